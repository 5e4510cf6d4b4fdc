''' <summary>
''' The matched device's attributes: FindTheHid sets DeviceAttributes.Size, has HidD_GetAttributes
''' fill the rest, and compares and lists the vendor, product and version numbers.
''' </summary>
Friend Class Hid
    Friend DeviceAttributes As HIDD_ATTRIBUTES
End Class
