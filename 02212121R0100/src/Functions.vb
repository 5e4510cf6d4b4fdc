' Handles HID discovery, hot-plug tracking, command and response exchange with the meter, and the
' 512-byte configuration image kept in Form1.DevMemImgWorking. FindTheHid finds the device by
' vendor and product number and opens a query handle, an overlapped read handle and a write
' handle. RegisterMyApm then asks for attach and remove messages, which OnDeviceChange handles by
' matching the path name and, on attach, calling GetApmInfo. UsbDataIO sends one command per
' output report and waits up to three seconds for the reply, reopening the handles when a removal
' has set them to Nothing. TransferFormToDevMemImgWorking packs the form's controls into the image
' as bit flags, signed 16-bit values, characters and 4-byte floats, and
' TransferDevMemImgWorkingToForm unpacks them; the save and load routines move the same 512 bytes
' to and from a text file.
Option Strict Off
Option Explicit On
Imports Microsoft.Win32.SafeHandles
Imports System.Threading
Imports System.Runtime.InteropServices
''' <summary>
''' As a module, its fields exist once for the whole program: the three device handles, Capabilities
''' and the notification handle are shared by FindTheHid, UsbDataIO, OnDeviceChange and Shutdown, so
''' opening, closing or clearing a handle in one routine changes what the others see.
''' </summary>
Module Functions
#Region "Structures"

    ''' <summary>
    ''' Managed view of the header that starts every device-change broadcast; DeviceNameMatch copies
    ''' LParam into it first so it can check dbch_devicetype and read dbch_size before using the
    ''' longer interface layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Class DEV_BROADCAST_HDR
        Friend dbch_size As Int32
        Friend dbch_devicetype As Int32
        Friend dbch_reserved As Int32
    End Class

    <StructLayout(LayoutKind.Sequential)> Class DEV_BROADCAST_DEVICEINTERFACE
        Friend dbcc_size As Int32
        Friend dbcc_devicetype As Int32
        Friend dbcc_reserved As Int32
        Friend dbcc_classguid As System.Guid
        ''' <summary>
        ''' Marks only where the variable-length name would begin; registration needs no name, so
        ''' this field is neither filled nor read.
        ''' </summary>
        Friend dbcc_name As Short
    End Class

    ''' <summary>
    ''' Receiving-side layout with room for the path name: CharSet.Auto makes the Char array marshal
    ''' as UTF-16 on Windows NT-based systems, and the fixed-length array lets PtrToStructure copy
    ''' the name out of a message without knowing its length beforehand.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Class DEV_BROADCAST_DEVICEINTERFACE_1
        Friend dbcc_size As Int32
        Friend dbcc_devicetype As Int32
        Friend dbcc_reserved As Int32
        ''' <summary>
        ''' The class GUID arrives here as 16 raw bytes instead of a Guid; DeviceNameMatch reads
        ''' only the name.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.U1)> Friend dbcc_classguid() As Byte
        ''' <summary>
        ''' The marshaller fills this array at its SizeConst length of 255 characters;
        ''' DeviceNameMatch then builds the name from only the first stringSize characters.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=255)> Friend dbcc_name() As Char
    End Class

    ' Structure used by FindTheHid to obtain the device path name.
    <StructLayout(LayoutKind.Sequential)> Friend Structure SP_DEVICE_INTERFACE_DATA
        Friend cbSize As Int32
        Friend InterfaceClassGuid As System.Guid
        Friend Flags As Int32
        Friend Reserved As System.IntPtr
    End Structure

    ' The following structures are defined in C++ as packed, but because all of the fields
    ' are WORDs, no padding is added, even when unpacked. Therefore, pack = 4 (default) will
    ' also work.
    <StructLayout(LayoutKind.Sequential)> Friend Structure HIDD_ATTRIBUTES
        ''' <summary>
        ''' Must hold Marshal.SizeOf of the whole structure before HidD_GetAttributes is called, as
        ''' FindTheHid does; the three UShort fields then receive the vendor, product and version
        ''' numbers that FindTheHid compares and lists.
        ''' </summary>
        Friend Size As Integer
        Friend VendorID As UShort
        Friend ProductID As UShort
        Friend VersionNumber As UShort
    End Structure

    ''' <summary>
    ''' Filled by HidP_GetCaps through GetDeviceCapabilities; UsbDataIO and
    ''' ExchangeInputAndOutputReports size their report buffers from InputReportByteLength and
    ''' OutputReportByteLength, which include the leading report-ID byte.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Friend Structure HIDP_CAPS
        Friend Usage As Short
        Friend UsagePage As Short
        Friend InputReportByteLength As Short
        Friend OutputReportByteLength As Short
        Friend FeatureReportByteLength As Short
        ''' <summary>
        ''' Seventeen reserved Shorts keep the later count fields at the offsets hid.dll writes them
        ''' to; a different count would shift every field after it.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=17)> Public Reserved() As Short
        Friend NumberLinkCollectionNodes As Short
        Friend NumberInputButtonCaps As Short
        Friend NumberInputValueCaps As Short
        Friend NumberInputDataIndices As Short
        Friend NumberOutputButtonCaps As Short
        Friend NumberOutputValueCaps As Short
        Friend NumberOutputDataIndices As Short
        Friend NumberFeatureButtonCaps As Short
        Friend NumberFeatureValueCaps As Short
        Friend NumberFeatureDataIndices As Short
    End Structure

    ''' <summary>
    ''' Signature for handing an action name and its text to the form; GetInputReportData sends
    ''' pairs such as AddItemToListBox through Form1.MyMarshalToForm, and AccessForm takes the same
    ''' two arguments.
    ''' </summary>
    Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)

    ''' <summary>
    ''' Same parameter list as ReportIn.Read, so ExchangeInputAndOutputReports can bind
    ''' InputReportViaInterruptTransfer.Read to it and start it with BeginInvoke; the ByRef
    ''' detection flag, buffer and success values come back only through EndInvoke in
    ''' GetInputReportData.
    ''' </summary>
    Private Delegate Sub ReadInputReportDelegate(ByVal hidHandle As SafeFileHandle, ByVal readHandle As SafeFileHandle, ByVal writeHandle As SafeFileHandle, ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
#End Region

#Region "Report Transfer Classes"
    ''' <summary>
    ''' Base for output-report senders; Write returns the WriteFile result so a caller can tell
    ''' whether the report left the host.
    ''' </summary>
    Friend MustInherit Class ReportOut
        Friend MustOverride Function Write(ByVal reportBuffer() As Byte, ByVal deviceHandle As SafeFileHandle) As Boolean
    End Class

    ''' <summary>
    ''' Sends an output report with a plain WriteFile on the write handle, which UsbDataIO and
    ''' FindTheHid open without FILE_FLAG_OVERLAPPED, so the call blocks until Windows accepts the
    ''' report.
    ''' </summary>
    Public Class OutputReportViaInterruptTransfer
        Inherits ReportOut

        ''' <summary>
        ''' The buffer must already be OutputReportByteLength long with the report ID in byte 0,
        ''' because its whole length is passed as the byte count.
        ''' </summary>
        Friend Overrides Function Write(ByVal outputReportBuffer() As Byte, ByVal writeHandle As SafeFileHandle) As Boolean
            ' Writes an Output report to the device using WriteFile.
            Dim numberOfBytesWritten As Integer = 0

            Try
                ' IntPtr.Zero for the overlapped pointer makes the write synchronous;
                ' numberOfBytesWritten is filled but not passed back to the caller.
                Dim success As Boolean = WriteFile(writeHandle, outputReportBuffer, outputReportBuffer.Length, numberOfBytesWritten, IntPtr.Zero)

                Debug.Print("WriteFile success = " & success)

                ' A failed write closes the write handle here, so that handle object cannot carry
                ' another report afterwards.
                If Not success Then
                    If Not writeHandle.IsInvalid Then
                        writeHandle.Close()
                    End If
                End If
                Return success

            Catch ex As Exception
                DisplayException("Write", ex)
                Throw
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Base for input-report readers; results come back through ByRef parameters instead of a
    ''' return value so the method fits ReadInputReportDelegate.
    ''' </summary>
    Friend MustInherit Class ReportIn
        Friend MustOverride Sub Read(ByVal hidHandle As SafeFileHandle, ByVal readHandle As SafeFileHandle, ByVal writeHandle As SafeFileHandle, ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
    End Class

    ''' <summary>
    ''' Reads one input report with an overlapped ReadFile and a three-second wait, and tears down
    ''' all three handles and marks the device disconnected when no report arrives in time.
    ''' </summary>
    Public Class InputReportViaInterruptTransfer
        Inherits ReportIn

        ''' <summary>
        ''' Stops the outstanding read on readHandle with CancelIo before any handle is closed, so
        ''' no pending transfer is left writing into the unmanaged buffer that Read frees in its
        ''' Finally block.
        ''' </summary>
        Public Sub CancelTransfer(ByVal hidHandle As SafeFileHandle, ByVal readHandle As SafeFileHandle, ByVal writeHandle As SafeFileHandle, ByVal eventObject As IntPtr)
            ' Cancels a pending ReadFile and closes the handles.
            Try
                CancelIo(readHandle)
                Debug.WriteLine("************ReadFile error*************")

                If Not hidHandle.IsInvalid Then
                    hidHandle.Close()
                End If

                If Not readHandle.IsInvalid Then
                    readHandle.Close()
                End If

                If Not writeHandle.IsInvalid Then
                    writeHandle.Close()
                End If

            Catch ex As Exception
                DisplayException("CancelTransfer", ex)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The caller supplies inputReportBuffer already sized to InputReportByteLength; its length
        ''' sets both the unmanaged allocation and the ReadFile byte count, and on success only
        ''' numberOfBytesRead bytes are copied back.
        ''' </summary>
        Friend Overrides Sub Read(ByVal hidHandle As SafeFileHandle, ByVal readHandle As SafeFileHandle, ByVal writeHandle As SafeFileHandle, ByRef myDeviceDetected As Boolean, ByRef inputReportBuffer() As Byte, ByRef success As Boolean)
            ' Reads an Input report from the device using an overlapped ReadFile.
            Dim eventObject As IntPtr
            Dim hidOverlapped As New NativeOverlapped
            Dim nonManagedBuffer As IntPtr
            Dim nonManagedOverlapped As IntPtr
            Dim numberOfBytesRead As Integer

            Try
                ' Creates the auto-reset event and places it in hidOverlapped; this must come
                ' before StructureToPtr so the unmanaged copy carries the event handle.
                PrepareForOverlappedTransfer(hidOverlapped, eventObject)

                ' Allocate memory for the input buffer and overlapped structure.
                nonManagedBuffer = Marshal.AllocHGlobal(inputReportBuffer.Length)
                nonManagedOverlapped = Marshal.AllocHGlobal(Marshal.SizeOf(hidOverlapped))
                ' An overlapped read needs the structure at a fixed address for the whole
                ' transfer, so it is copied to unmanaged memory instead of being passed as a
                ' managed value.
                Marshal.StructureToPtr(hidOverlapped, nonManagedOverlapped, False)

                ' With an overlapped handle ReadFile normally returns False at once while the read
                ' stays pending; True means a report was already queued and numberOfBytesRead is
                ' valid immediately.
                success = ReadFile(readHandle, nonManagedBuffer, inputReportBuffer.Length, numberOfBytesRead, nonManagedOverlapped)

                ' Any False result is treated as pending and waited on; the 3000 ms limit caps how
                ' long the calling thread blocks when the device does not answer.
                If Not success Then
                    Debug.WriteLine("waiting for ReadFile")

                    ' Wait for results or a timeout.
                    Select Case WaitForSingleObject(eventObject, 3000)
                        ' The event was signalled, so GetOverlappedResult with bWait False fetches
                        ' the final byte count without blocking again.
                        Case WAIT_OBJECT_0
                            success = True
                            Debug.WriteLine("ReadFile completed successfully.")
                            GetOverlappedResult(readHandle, nonManagedOverlapped, numberOfBytesRead, False)

                        ' No report within 3000 ms: the read is cancelled, the handles closed and
                        ' the detection flag cleared so later code treats the device as gone.
                        Case WAIT_TIMEOUT
                            CancelTransfer(hidHandle, readHandle, writeHandle, eventObject)
                            Debug.WriteLine("Readfile timeout")
                            success = False
                            myDeviceDetected = False
                            Form1.ToolStripStatusLabel2.Text = "Disconnected"

                        Case Else
                            CancelTransfer(hidHandle, readHandle, writeHandle, eventObject)
                            Debug.WriteLine("Readfile undefined error")
                            success = False
                            myDeviceDetected = False
                            Form1.ToolStripStatusLabel2.Text = "Disconnected"
                    End Select
                End If

                ' Copies only the bytes actually read; any remaining bytes of inputReportBuffer
                ' keep their earlier contents.
                If success Then
                    Marshal.Copy(nonManagedBuffer, inputReportBuffer, 0, numberOfBytesRead)
                End If

            Catch ex As Exception
                DisplayException("Read", ex)
                Throw
            Finally
                ' Both allocations and the event are released whether the read succeeded, timed out
                ' or threw.
                If Not (nonManagedOverlapped = IntPtr.Zero) Then
                    Marshal.FreeHGlobal(nonManagedOverlapped)
                End If
                If Not (nonManagedBuffer = IntPtr.Zero) Then
                    Marshal.FreeHGlobal(nonManagedBuffer)
                End If
                CloseHandle(eventObject)
            End Try
        End Sub
    End Class
#End Region

#Region "API Declarations"
    ' API declarations for HID functions
    <DllImport("hid.dll", SetLastError:=True)> Public Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As Boolean
    End Function
    ''' <summary>
    ''' Reports how many input reports hid.dll buffers for the handle; GetNumberOfInputBuffers wraps
    ''' this call.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)> Public Function HidD_GetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Integer) As Boolean
    End Function
    <DllImport("hid.dll", SetLastError:=True)> Public Function HidD_SetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByVal NumberBuffers As Integer) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> Public Sub HidD_GetHidGuid(ByRef HidGuid As System.Guid)
    End Sub
    ''' <summary>
    ''' Fills HIDD_ATTRIBUTES by reference; its Size field must be set before the call.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)> Public Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    End Function
    ''' <summary>
    ''' Returns an unmanaged pointer in PreparsedData that has to be released with
    ''' HidD_FreePreparsedData, which GetDeviceCapabilities does in its Finally block.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)> Public Function HidD_GetPreparsedData(ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Returns a status code as an Integer rather than a Boolean; the capabilities themselves are
    ''' written into the ByRef structure.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)> Public Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Integer
    End Function
    <DllImport("hid.dll", SetLastError:=True)> Public Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
    End Function

    ' API declarations for kernel32 functions
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInteger, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As SafeFileHandle

    End Function

    ''' <summary>
    ''' Cancels pending I/O issued by the calling thread on the handle; both timeout paths call it
    ''' before closing the handles.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)> Public Function CancelIo(ByVal hFile As SafeFileHandle) As Integer
    End Function

    ''' <summary>
    ''' Takes a managed Byte array, which the marshaller pins for the duration of the synchronous
    ''' call; it is only called here with IntPtr.Zero as the overlapped pointer.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)> Public Function WriteFile(ByVal hFile As SafeFileHandle, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' PrepareForOverlappedTransfer calls this with an empty name, auto-reset and an unsignalled
    ''' start, so each completed read signals the wait exactly once.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Function CreateEvent(ByVal SecurityAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal lpName As String) As IntPtr

    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> Public Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Takes the buffer as an IntPtr because an overlapped read may write into it after the call
    ''' returns, so the memory must stay at a fixed unmanaged address.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)> Public Function ReadFile(ByVal hFile As SafeFileHandle, ByVal lpBuffer As IntPtr, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns WAIT_OBJECT_0 or WAIT_TIMEOUT as defined below; any other value goes to the Case
    ''' Else paths of the read routines.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)> Public Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    End Function

    ''' <summary>
    ''' Called only after the event has been signalled, hence bWait False.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Function GetOverlappedResult(ByVal hFile As SafeFileHandle, ByVal lpOverlapped As IntPtr, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Boolean) As Boolean
    End Function

    ' API declarations for Setup Functions
    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Function SetupDiGetClassDevs(ByRef ClassGuid As System.Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Returns False once MemberIndex passes the last interface, which both enumeration loops use
    ''' as their end condition.
    ''' </summary>
    <DllImport("setupapi.dll", SetLastError:=True)> Public Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    ''' <summary>
    ''' Called twice per interface: first with a null buffer and size 0 to learn RequiredSize, then
    ''' with a buffer of that size.
    ''' </summary>
    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, ByVal DeviceInfoData As IntPtr) As Boolean

    End Function

    ''' <summary>
    ''' Frees the device information set from SetupDiGetClassDevs; both enumeration routines call it
    ''' in their Finally blocks.
    ''' </summary>
    <DllImport("setupapi.dll", SetLastError:=True)> Public Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Returns a zero handle on failure, which RegisterForDeviceNotifications turns into False.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> Public Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)> Public Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As Boolean
    End Function

#End Region

#Region "Code"
    ' ********************************************************************************************
    ' Connection specific constants
    ' ********************************************************************************************

    Friend Const WM_DEVICECHANGE As Integer = &H219 ' (537) A device has been inserted or removed
    ''' <summary>
    ''' Event codes carried in WParam of WM_DEVICECHANGE; OnDeviceChange acts on these two and
    ''' ignores every other code.
    ''' </summary>
    Friend Const DBT_DEVICEARRIVAL As Integer = &H8000 ' = 32768; A device has been attached
    Friend Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004 ' = 32772; A device has been removed
    ''' <summary>
    ''' Device type for interface-class notifications, used both when registering and when
    ''' DeviceNameMatch checks an incoming header.
    ''' </summary>
    Friend Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5

    ' Allow sharing of the requested access to the device.
    Friend Const FILE_SHARE_READ As Integer = 1
    ''' <summary>
    ''' Both share flags are passed on every CreateFile here so the query, read and write handles
    ''' can all be open on the same device at once.
    ''' </summary>
    Friend Const FILE_SHARE_WRITE As Integer = 2

    ' Device still exists.
    Friend Const OPEN_EXISTING As Integer = 3

    ' Specifies whether to request read or write access to the device.
    Friend Const GENERIC_READ As UInteger = &H80000000UI
    ''' <summary>
    ''' Read and write access go on separate handles: GENERIC_READ for the overlapped read handle
    ''' and GENERIC_WRITE for the synchronous write handle.
    ''' </summary>
    Friend Const GENERIC_WRITE As UInteger = &H40000000UI

    ''' <summary>
    ''' Requested only for the read handle; without it ReadFile would block until a report arrived
    ''' and the three-second wait in the read paths would not apply.
    ''' </summary>
    Friend Const FILE_FLAG_OVERLAPPED As Integer = &H40000000

    ' Bit mask for searching for enumerated devices only found on system.
    Friend Const DIGCF_PRESENT As Integer = &H2

    ' Bit mask for searching for enumerated devices that support a particular type of interface.
    ' These bit masks are combined using a bitwise OR operation.
    Friend Const DIGCF_DEVICEINTERFACE As Integer = &H10

    ' Specifies that the handle is a window handle.
    Friend Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = 0

    ' Returned if function call was successful
    Friend Const WAIT_OBJECT_0 As Integer = 0

    ' Returned if ReadFile times out.
    Friend Const WAIT_TIMEOUT As Integer = 258

    ' Windows handles (To be initialized and closed by FindTheHid())
    Private readHandle As SafeFileHandle
    Private writeHandle As SafeFileHandle
    ''' <summary>
    ''' Form whose window handle RegisterMyApm registers for device notifications; it must be
    ''' assigned before RegisterMyApm runs.
    ''' </summary>
    Friend FrmMy As Form1
    ''' <summary>
    ''' hidHandle is opened with no access rights and used only for hid.dll queries, while
    ''' readHandle and writeHandle carry the reports. OnDeviceChange sets all three to Nothing on a
    ''' matching removal, and UsbDataIO takes a Nothing readHandle as its cue to open fresh handles.
    ''' </summary>
    Private hidHandle As SafeFileHandle

    ' For WM_DEVICECHANGE notifications/messages
    Private deviceNotificationHandle As IntPtr  ' used by RegisterDeviceNotifications() and StopReceivingDeviceNotifications()

    ' Set when Windows holds exclusive access to the device's reports.
    Private exclusiveAccess As Boolean

    ' HID Capabilities
    Public Capabilities As HIDP_CAPS

    ''' <summary>
    ''' FindTheHid accepts a device only when both the vendor and the product number in its
    ''' attributes equal these two values.
    ''' </summary>
    Public myVendorID As Integer = 1240    ' Used to find the hid usb device
    Public myProductID As Integer = 63
    ''' <summary>
    ''' FindTheHid reads each candidate's attributes into this object's DeviceAttributes field
    ''' before comparing them.
    ''' </summary>
    Public MyHid As New Hid()

    ''' <summary>
    ''' Acts on WM_DEVICECHANGE for the registered interface class only when the path in the message
    ''' matches Form1.ApmDevicePathName, so other HID devices coming and going leave the detection
    ''' flag, menus and handles untouched.
    ''' </summary>
    Friend Sub OnDeviceChange(ByVal m As System.Windows.Forms.Message)

        Try

            'My device (ApmDeviceDetected) has been attached or removed.

            If (m.WParam.ToInt32 = DBT_DEVICEARRIVAL) Then
                System.Diagnostics.Debug.WriteLine("A device has been attached.")
                ' GetApmInfo works through UsbDataIO, which reopens the handles when readHandle is
                ' Nothing, as it is after a matching removal has been handled.
                If (DeviceNameMatch(m, Form1.ApmDevicePathName) = True) Then
                    Form1.lstResults.Items.Add("My device attached.")
                    Form1.ToolStripStatusLabel2.Text = "Connected"
                    Form1.ApmDeviceDetected = True
                    Form1.LoadToolStripMenuItem.Enabled = True
                    Form1.SaveToolStripMenuItem1.Enabled = True
                    GetApmInfo()
                End If

            ElseIf m.WParam.ToInt32 = DBT_DEVICEREMOVECOMPLETE Then
                System.Diagnostics.Debug.WriteLine("A device has been removed.")
                ' A matching removal clears the detection flag, disables load and save, and
                ' empties the three identity strings so nothing stale is shown.
                If (DeviceNameMatch(m, Form1.ApmDevicePathName) = True) Then
                    Form1.lstResults.Items.Add("My device removed.")
                    Form1.ToolStripStatusLabel2.Text = "Disconnected"
                    Form1.ApmDeviceDetected = False
                    Form1.LoadToolStripMenuItem.Enabled = False
                    Form1.SaveToolStripMenuItem1.Enabled = False

                    ' Clear the device information.
                    Form1.ApmDeviceManufacturer = ""
                    Form1.ApmDeviceProductName = ""
                    Form1.ApmDeviceProductFirmware = ""

                    ' Release the device's handles.
                    readHandle = Nothing
                    ' The handles are dropped without Close; setting readHandle to Nothing is what
                    ' makes the next UsbDataIO call open new ones.
                    writeHandle = Nothing
                    hidHandle = Nothing

                End If
            End If
        Catch ex As Exception
            DisplayException("OnDeviceChange", ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Sends one command and returns the device's reply: the output report carries report ID 0 in
    ''' byte 0, ApmCmd in byte 1 and ApmOptCnt option bytes from byte 2, and the result is the whole
    ''' input report. It returns Nothing when the device is not detected or the handles or report
    ''' sizes are unusable. Example: UsbDataIO(18, 0, buf) sends 0, 18 and then zeros, and returns
    ''' InputReportByteLength bytes.
    ''' </summary>
    Public Function UsbDataIO(ByVal ApmCmd As Byte, ByVal ApmOptCnt As Byte, ByVal ApmOptAry() As Byte) As Byte()
        ' This is the interface to the USB Bus.
        ' Note the data that can be returned is limited to the size of the Input report 
        ' or 65 Characters.
        ' The calling routine must be aware of this by knowing the device being interfaced to.
        Dim ApM_Out_Data() As Byte = Nothing
        Dim ApM_In_Data() As Byte = Nothing
        Try
            ' After a read timeout ApmDeviceDetected is False, so every later call returns Nothing
            ' here until a detection routine sets the flag again.
            If Form1.ApmDeviceDetected = False Then Return ApM_In_Data

            ' Prepare to communicate with the device.
            If readHandle Is Nothing Then
                ' Open a handle used to query the device.

                hidHandle = CreateFile(Form1.ApmDevicePathName, 0, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, 0)

                ' If the handle is valid, use it to set device capabilities.
                If hidHandle.IsInvalid = False Then
                    ' The device was detected.

                    ' Set the Capabilities property using the hidHandle.  
                    Capabilities = GetDeviceCapabilities(hidHandle)
                    ' Get the number of input buffers
                    GetInputReportBufferSize()

                    ' Setting FILE_FLAG_OVERLAPPED in dwFlagsAndAttributes enables
                    ' asynchronous reads.

                    readHandle = CreateFile(Form1.ApmDevicePathName, GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_OVERLAPPED, 0)

                    ' The write handle is opened only when the read handle opened; otherwise
                    ' writeHandle keeps whatever value it had before.
                    If readHandle.IsInvalid = False Then
                        ' Get a handle for writing Output reports to the device.
                        writeHandle = CreateFile(Form1.ApmDevicePathName, GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, 0)
                    End If

                End If
            End If

            ' Exchange reports with the device.
            If Not (readHandle Is Nothing) And Not (writeHandle Is Nothing) Then
                ' Both handles must be open; otherwise the method skips the exchange and returns
                ' Nothing.
                If readHandle.IsInvalid = False And writeHandle.IsInvalid = False Then
                    ' Set the size of the report buffers.
                    If (Capabilities.OutputReportByteLength > 0) And (Capabilities.InputReportByteLength > 0) Then

                        ' Resizing from Nothing creates zero-filled arrays, so unused option bytes
                        ' go out as zeros and, after a failed read, the input array is returned
                        ' all zeros.
                        Array.Resize(ApM_Out_Data, Capabilities.OutputReportByteLength)
                        Array.Resize(ApM_In_Data, Capabilities.InputReportByteLength)

                        ' Write a report
                        ApM_Out_Data(0) = 0
                        ' Byte 0 stays 0 as the report ID; the command code follows in byte 1.
                        ApM_Out_Data(1) = ApmCmd
                        ' Options are copied to index ix+2, so ApmOptCnt may not exceed
                        ' OutputReportByteLength minus 2 or the length of ApmOptAry. The guard
                        ' matters because the loop variable is a Byte, and an upper bound of -1
                        ' cannot be converted to it.
                        If ApmOptCnt > 0 Then
                            For ix As Byte = 0 To ApmOptCnt - 1
                                ApM_Out_Data(ix + 2) = ApmOptAry(ix)
                            Next
                        End If

                        ' Create an instance of the OutputReportViaInterruptTransfer class. 
                        Dim writeControl As New OutputReportViaInterruptTransfer

                        ' Transmit a write request to the device.
                        writeControl.Write(ApM_Out_Data, writeHandle)

                        ' Read a report

                        ' The device firmware should not cause a long delay between receiving a 
                        ' read request and sending back an input report.

                        ' Prepare the NativeOverlapped object that the ReadFile method uses
                        ' to return data asynchronously.

                        ' Declare variables used with overlapped I/O.        
                        Dim myHidOverlapped As New NativeOverlapped
                        Dim eventObject As IntPtr
                        Dim numberOfBytesRead As Integer

                        ' Same overlapped read as InputReportViaInterruptTransfer.Read, done
                        ' inline on the calling thread, so the caller waits up to three seconds
                        ' for the reply.
                        PrepareForOverlappedTransfer(myHidOverlapped, eventObject)

                        ' Allocate memory for the buffer used to hold the input report.
                        Dim ptrToReadBuffer As IntPtr = Marshal.AllocHGlobal(ApM_In_Data.Length)

                        ' Allocate memory for the NativeOverlapped structure.
                        Dim ptrToNativeOverlappedStructure As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(myHidOverlapped))

                        ' Copy the NativeOverlapped object to unmanaged memory.
                        Marshal.StructureToPtr(myHidOverlapped, ptrToNativeOverlappedStructure, False)

                        ' ReadFile gets an input report from the device.
                        Dim success As Boolean = ReadFile(readHandle, ptrToReadBuffer, ApM_In_Data.Length, numberOfBytesRead, ptrToNativeOverlappedStructure)

                        ' False normally means the read is pending; the wait below decides between
                        ' a completed report, a timeout and any other result.
                        If (Not (success)) Then
                            ' Asynchronous transfer or undefined error
                            ' Wait for results or a timeout
                            System.Diagnostics.Debug.WriteLine("waiting for ReadFile")

                            ' A device that replies within 3000 ms signals the event; otherwise
                            ' the timeout branch shuts the connection down.
                            Select Case WaitForSingleObject(eventObject, 3000)
                                Case WAIT_OBJECT_0
                                    success = True
                                    System.Diagnostics.Debug.WriteLine("ReadFile completed successfully.")
                                    ' ReadFile completed successfully.
                                    ' GetOverlappedResult provides the number of bytes returned.
                                    GetOverlappedResult(readHandle, ptrToNativeOverlappedStructure, numberOfBytesRead, False)

                                    ' A timeout. Close the handles and set ApmDeviceDetected to false so the next
                                    ' access attempt will search for the device.
                                Case WAIT_TIMEOUT
                                    ' CancelIo runs before closing so the pending read cannot
                                    ' complete into the buffer freed further down.
                                    CancelIo(readHandle)

                                    If (Not (hidHandle.IsInvalid)) Then
                                        hidHandle.Close()
                                    End If

                                    If (Not (readHandle.IsInvalid)) Then
                                        readHandle.Close()
                                    End If

                                    If (Not (writeHandle.IsInvalid)) Then
                                        writeHandle.Close()
                                    End If

                                    System.Diagnostics.Debug.WriteLine("Readfile timeout")
                                    success = False
                                    ' Clearing the flag makes later UsbDataIO calls return Nothing
                                    ' at once.
                                    Form1.ApmDeviceDetected = False
                                    Form1.ToolStripStatusLabel2.Text = "Disconnected"

                                Case Else
                                    CancelIo(readHandle)
                                    ' Undefined error.                

                                    If (Not (hidHandle.IsInvalid)) Then
                                        hidHandle.Close()
                                    End If

                                    If (Not (readHandle.IsInvalid)) Then
                                        readHandle.Close()
                                    End If

                                    If (Not (writeHandle.IsInvalid)) Then
                                        writeHandle.Close()
                                    End If

                                    System.Diagnostics.Debug.WriteLine("Readfile undefined error")
                                    success = False
                                    Form1.ApmDeviceDetected = False
                                    Form1.ToolStripStatusLabel2.Text = "Disconnected"

                            End Select
                        End If

                        ' If an Input report was returned,
                        ' copy the data to the input buffer.
                        If (success) Then
                            ' Only the bytes read are copied; the rest of ApM_In_Data stays zero.
                            Marshal.Copy(ptrToReadBuffer, ApM_In_Data, 0, numberOfBytesRead)
                        End If
                        ' Both unmanaged blocks are released before returning; the managed copy in
                        ' ApM_In_Data is all that outlives the call.
                        If (Not (ptrToNativeOverlappedStructure = IntPtr.Zero)) Then
                            Marshal.FreeHGlobal(ptrToNativeOverlappedStructure)
                        End If
                        If (Not (ptrToReadBuffer = IntPtr.Zero)) Then
                            Marshal.FreeHGlobal(ptrToReadBuffer)
                        End If
                        CloseHandle(eventObject)

                    End If
                End If
            End If
            ' Returns Nothing for the early exits and a report-sized array otherwise, including
            ' after a failed read.
            Return ApM_In_Data
        Catch ex As Exception
            DisplayException("GetUsbString", ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes a 513-line text file: a header line with the executable's file name, then the 512
    ''' bytes of Form1.DevMemImgWorking as decimal integers, one per line in address order.
    ''' GoLoadConfigurationData skips the header and reads the same 512 lines back.
    ''' </summary>
    Public Sub GoSaveConfigurationData(ByVal FilePath As String, ByVal FileName As String)
        GoSaveImageData(FilePath, FileName, Form1.DevMemImgWorking, 512)
    End Sub

    ''' <summary>
    ''' Saves DevCalImage's 256 bytes in the layout of the configuration file.
    ''' </summary>
    Public Sub GoSaveCalibrationData(ByVal FilePath As String, ByVal FileName As String)
        GoSaveImageData(FilePath, FileName, Form1.DevCalImage, 256)
    End Sub

    ''' <summary>
    ''' Loads a file written by GoSaveCalibrationData into DevCalImage and shows its values in the
    ''' TB_Cal_* boxes; a file that fails leaves both as they were.
    ''' </summary>
    Public Sub GoLoadCalibrationData(ByVal FilePath As Object, ByVal FileName As Object)
        Dim Box() As Control
        Dim ix As Integer
        If GoLoadImageData(FilePath, FileName, Form1.DevCalImage, 256) Then
            For ix = 0 To 62
                Box = Form1.Controls.Find("TB_Cal_" & ix, True)
                If Box.Length > 0 Then Box(0).Text = BitConverter.ToSingle(Form1.DevCalImage, 4 * ix)
            Next ix
        End If
    End Sub

    Private Sub GoSaveImageData(ByVal FilePath As String, ByVal FileName As String, ByVal Image() As Byte, ByVal Count As Integer)
        Dim MemCount As Integer
        Dim FileWriter As System.IO.StreamWriter
        ' FilePath and FileName are joined with a backslash; an existing file of that name is
        ' overwritten, not appended to.
        FileWriter = New System.IO.StreamWriter(FilePath & "\" & FileName)
        Try
            ' Output the memory image values into the file.
            FileWriter.WriteLine(System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase))
            ' Exactly 512 values, addresses 0 to 511, the same span the copy and compare routines
            ' use.
            For MemCount = 0 To Count - 1
                FileWriter.WriteLine(CInt(Image(MemCount)))
            Next MemCount
            ' Close file.
            FileWriter.Close()
        Finally
            ' close the file before exiting
            If Not FileWriter Is Nothing Then
                ' Dispose after Close does no harm and also releases the file when a write throws.
                FileWriter.Dispose()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Reads a file in the layout GoSaveConfigurationData writes. Values go into a temporary array
    ''' first and reach Form1.DevMemImgWorking only after all 512 lines have been read and
    ''' converted, so a failure part way leaves the working image unchanged; each failure shows one
    ''' message box and jumps to Test_Error.
    ''' </summary>
    Public Sub GoLoadConfigurationData(ByVal FilePath As Object, ByVal FileName As Object)
        GoLoadImageData(FilePath, FileName, Form1.DevMemImgWorking, 512)
    End Sub

    Private Function GoLoadImageData(ByVal FilePath As Object, ByVal FileName As Object, ByVal Image() As Byte, ByVal Count As Integer) As Boolean
        Dim strData As String
        Dim MemCount As Integer
        ' Declared with 513 slots; indices 0 to 511 are used.
        Dim cmdData(512) As Byte
        Dim FileReader As System.IO.StreamReader

        Try
            ' A path that cannot be opened shows a message and ends the method without touching
            ' the image.
            FileReader = My.Computer.FileSystem.OpenTextFileReader(FilePath + "\" + FileName)
        Catch ex As Exception
            MsgBox("Error opening file", MsgBoxStyle.Exclamation, "Error")
            GoTo Test_Error
        End Try

        Try
            ' Discards the header line holding the saving program's file name; its content is not
            ' checked.
            strData = FileReader.ReadLine()
        Catch ex As Exception
            MsgBox("Error opening file", MsgBoxStyle.Exclamation, "Error")
            FileReader.Close()
            GoTo Test_Error
        End Try

        Try
            ' Lines past the end of the file come back as Nothing, which CDbl_Chk treats like an
            ' empty string, so a short file loads 0 for the missing addresses.
            For MemCount = 0 To Count - 1
                strData = FileReader.ReadLine()
                ' Each Double is converted to a Byte: fractions round to a whole number, and a
                ' value outside 0 to 255 raises an overflow that the Catch below reports as a load
                ' error.
                cmdData(MemCount) = CDbl_Chk(strData)
            Next MemCount
        Catch ex As Exception
            MsgBox("Error opening file", MsgBoxStyle.Exclamation, "Error")
            FileReader.Close()
            GoTo Test_Error
        End Try
        FileReader.Close()
        ' Reached only when every line was converted, so the working image is replaced in one
        ' pass.
        For MemCount = 0 To Count - 1
            Image(MemCount) = cmdData(MemCount)
        Next MemCount
        Return True
' Common exit for all three failure paths; the image is untouched when any of them is taken.
Test_Error:
    End Function

    ''' <summary>
    ''' Queries the device's identity in order: an echo command with a fixed text, then
    ''' manufacturer, product name and firmware version. Each reply holds a length in byte 2 and
    ''' that many characters from byte 3, which are appended one by one to the matching Form1 field.
    ''' A Nothing reply to the manufacturer query shows a communications error and clears the
    ''' detection flag.
    ''' </summary>
    Public Sub GetApmInfo() 'Returns Manufacturer Product Name and Firmware Version 
        Dim ix As Byte
        Dim ApM_In_Data() As Byte = Nothing
        ' 65 bytes, indices 0 to 64; the later queries pass an option count of 0, so none of these
        ' bytes are sent with them.
        Dim ApM_Out_Data() As Byte = New Byte(64) {}
        ' Fixed text sent as the option bytes of the echo command.
        Dim te As String = "EXAMPLE INSTRUMENTS"
        ' The text length becomes both the loop bound and the option count, so the text must fit
        ' in the output report after its two leading bytes.
        Dim Temp_Len As Byte = Len(te)
        For ix = 1 To Temp_Len
            ApM_Out_Data(ix - 1) = Asc(Mid(te, ix, 1))
        Next ix
        ' The reply to command 25 is overwritten by the next call without being read.
        ApM_In_Data = UsbDataIO(25, Len(te), ApM_Out_Data) ' Echo
        ApM_In_Data = UsbDataIO(17, 0, ApM_Out_Data) ' Manufacturer name
        ' A Nothing reply here shows the error and stops; a later query returns Nothing once a
        ' timeout has cleared the flag, and then leaves its field as it was.
        If (ApM_In_Data Is Nothing) Then
            MsgBox(Form1.BrandProdCodeName & " Communications Error", MsgBoxStyle.Exclamation, "Error")
            Form1.ApmDeviceDetected = False
            Return
        End If
        ' The manufacturer field needs a positive length in byte 2; a reply with byte 2 = 5, for
        ' example, fills it from bytes 3 to 7. The field is cleared only when there is text to
        ' replace it, so an empty reply keeps the earlier value.
        If ApM_In_Data.Length > 3 Then
            If ApM_In_Data(2) > 0 Then
                Form1.ApmDeviceManufacturer = ""
                For ix = 3 To 2 + ApM_In_Data(2)
                    Form1.ApmDeviceManufacturer = Form1.ApmDeviceManufacturer & Chr(ApM_In_Data(ix))
                Next ix
            End If
        End If
        ApM_In_Data = UsbDataIO(18, 0, ApM_Out_Data) ' Product name
        If ApM_In_Data IsNot Nothing AndAlso ApM_In_Data.Length > 3 Then
            ' Product name and firmware replies need a length above 2, so one- or two-character
            ' answers leave the earlier values in place.
            If ApM_In_Data(2) > 2 Then
                Form1.ApmDeviceProductName = ""
                For ix = 3 To 2 + ApM_In_Data(2)
                    Form1.ApmDeviceProductName = Form1.ApmDeviceProductName & Chr(ApM_In_Data(ix))
                Next ix
            End If
        End If
        ApM_In_Data = UsbDataIO(26, 0, ApM_Out_Data) ' Firmware version
        If ApM_In_Data IsNot Nothing AndAlso ApM_In_Data.Length > 3 Then
            If ApM_In_Data(2) > 2 Then
                Form1.ApmDeviceProductFirmware = ""
                For ix = 3 To 2 + ApM_In_Data(2)
                    Form1.ApmDeviceProductFirmware = Form1.ApmDeviceProductFirmware & Chr(ApM_In_Data(ix))
                Next ix
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enumerates the HID interface paths, opens each with a no-access handle, and keeps the first
    ''' whose vendor and product numbers match myVendorID and myProductID. For the match it stores
    ''' the path in Form1.ApmDevicePathName, loads Capabilities, and opens the overlapped read
    ''' handle and the write handle that UsbDataIO uses. It returns the detection flag.
    ''' </summary>
    Public Function FindTheHid() As Boolean
        ' ***********************************************************************************
        '
        ' Searches for instances of the HID device.
        ' It also checks that the HID has the expected vendor and product IDs.
        ' Gets the device capabilities for the given device.
        ' ***********************************************************************************

        Dim success As Boolean
        ' Room for 128 path names; FindDeviceFromGuid fills them from index 0 and the remaining
        ' slots stay Nothing.
        Dim devicePathName(127) As String
        Dim hidGuid As System.Guid
        Dim deviceIndex As Int32
        Dim myHidDeviceAttributes As Boolean

        Try
            ' Starts from not detected, so the result reflects only this search.
            Form1.ApmDeviceDetected = False
            Form1.ToolStripStatusLabel2.Text = "Disconnected"

            ' The Hid.dll DLL gets the GUID from Windows that identifies the HID Class.

            HidD_GetHidGuid(hidGuid)

            ' Fill an array with the device path names of all attached HIDs.
            success = FindDeviceFromGuid(hidGuid, devicePathName)

            ' If there is at least one HID, attempt to read the Vendor ID and Product ID
            ' of each device until there is a match or all devices have been examined.

            If (success) Then
                ' The loop ends on the first match or after devicePathName.Length entries have
                ' been tried.
                deviceIndex = 0
                Form1.ToolStripStatusLabel2.Text = "Disconnected"
                ' Access 0 opens a handle that can query attributes even of devices Windows holds
                ' exclusively, such as keyboards and mice.
                Do
                    'Get a handle to the device.

                    hidHandle = CreateFile(devicePathName(deviceIndex), 0, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, 0)

                    'Find out if the device matches the one we're looking for.  
                    If (hidHandle.IsInvalid = False) Then

                        'Set the Size property of DeviceAttributes to the number of bytes in the structure.
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        myHidDeviceAttributes = HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                        ' When the attributes cannot be read, the handle is closed and the search
                        ' moves on to the next path.
                        If (myHidDeviceAttributes = True) Then

                            ' Check if this is the expected HID device
                            If (MyHid.DeviceAttributes.VendorID = myVendorID And MyHid.DeviceAttributes.ProductID = myProductID) Then

                                Form1.lstResults.Items.Add("Device detected:")
                                Form1.lstResults.Items.Add("  Vendor ID= " & Hex(MyHid.DeviceAttributes.VendorID))
                                Form1.lstResults.Items.Add("  Product ID = " & Hex(MyHid.DeviceAttributes.ProductID))
                                Form1.lstResults.Items.Add("  Version Number = " & Hex(MyHid.DeviceAttributes.VersionNumber))

                                ' Setting the flag ends the loop and leaves hidHandle open on the
                                ' matching device for the capability query below.
                                Form1.ApmDeviceDetected = True

                                Form1.ToolStripStatusLabel2.Text = "Connected"
                                ' This stored path is what RegisterMyApm, DeviceNameMatch and
                                ' UsbDataIO later compare against or open.
                                Form1.ApmDevicePathName = devicePathName(deviceIndex)

                            Else
                                ' It's not the expected device. 
                                Form1.ApmDeviceDetected = False

                                ' Close the device for now.  It will be reopened later.

                                hidHandle.Close()
                            End If
                        Else
                            ' There was a problem in retrieving the information.
                            Form1.ApmDeviceDetected = False

                            ' Close the device for now.  It will be reopened later.
                            hidHandle.Close()
                        End If
                    End If
                    ' Prepare for the next device. 
                    deviceIndex = deviceIndex + 1
                    ' If the device hasn't been detected, and more devices remain, continue to search. 
                Loop Until (Form1.ApmDeviceDetected = True Or (deviceIndex = devicePathName.Length))
            End If

            ' Everything below runs only for a match, using the hidHandle still open from the
            ' loop.
            If (Form1.ApmDeviceDetected) Then

                System.Diagnostics.Debug.WriteLine("RegisterForDeviceNotifications = " & myHidDeviceAttributes)

                ' Get the device capabilities.
                Capabilities = GetDeviceCapabilities(hidHandle)

                ' myHidDeviceAttributes is True whenever a match was found, since a match requires
                ' the attribute call to succeed.
                If (myHidDeviceAttributes) Then
                    ' The device was detected.

                    'Get the number of input buffers
                    GetInputReportBufferSize()

                    ' Setting FILE_FLAG_OVERLAPPED in dwFlagsAndAttributes enables
                    ' asynchronous reads.

                    readHandle = CreateFile(Form1.ApmDevicePathName, GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_OVERLAPPED, 0)

                    ' System devices (such as keyboard and mouse) are exclusively owned 
                    ' by Windows and aren't available for reading or writing by other applications.

                    If (readHandle.IsInvalid) Then
                        ' A read handle that cannot be opened is taken to mean Windows holds
                        ' exclusive access; no write handle is opened in that case.
                        exclusiveAccess = True
                        Form1.lstResults.Items.Add("The device is a system device.")
                        Form1.lstResults.Items.Add("Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.")
                        Form1.lstResults.Items.Add("Applications can access Feature reports only.")
                    Else
                        'Get a handle for writing Output reports to the device.
                        writeHandle = CreateFile(Form1.ApmDevicePathName, GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, 0)

                        ' Flush any waiting reports in the input buffer. (optional)
                        FlushQueue(readHandle)
                    End If
                End If
            Else
                ' Device not detected.
                Form1.lstResults.Items.Add("Device not found.")
                System.Diagnostics.Debug.WriteLine(" Device not found.")
            End If

            ' True only when a matching device was found during this call.
            Return Form1.ApmDeviceDetected

        Catch ex As Exception
            DisplayException("FindTheHid", ex)
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Registers FrmMy for HID arrival and removal messages, then re-enumerates the HID interfaces
    ''' and sets the detection flag only when one of them has the path FindTheHid stored. On a match
    ''' it enables the load and save menu items and reads the device identity through GetApmInfo,
    ''' then reports the result in the status label and list. It depends on FindTheHid having set
    ''' Form1.ApmDevicePathName and on FrmMy being assigned.
    ''' </summary>
    Public Function RegisterMyApm() As Boolean
        ' ***********************************************************************************
        '
        ' Registers for device notifications and searches for instances of the HID device
        ' whose path name matches the one found by FindTheHid.
        ' ***********************************************************************************

        Dim deviceInfoSet As IntPtr
        Dim deviceInterfaceData As SP_DEVICE_INTERFACE_DATA
        Dim deviceInterfaceDetailData As IntPtr
        Dim hidGuid As Guid
        Dim lastDevice As Boolean
        Dim memberIndex As Integer
        Dim requiredSize As Integer
        Dim success As Boolean

        Try
            ' Starts disconnected with load and save disabled, so they are enabled again only by a
            ' path match below.
            Form1.ApmDeviceDetected = False
            Form1.ToolStripStatusLabel2.Text = "Disconnected"
            Form1.LoadToolStripMenuItem.Enabled = False
            Form1.SaveToolStripMenuItem1.Enabled = False

            ' The Hid.dll DLL gets the GUID that Windows uses to
            ' identify the HID Class.

            HidD_GetHidGuid(hidGuid)

            ' Register to receive notification if the device is removed or attached.
            success = RegisterForDeviceNotifications(Form1.ApmDevicePathName, FrmMy.Handle, hidGuid, deviceNotificationHandle)
            ' The registration result goes only to the debug output; enumeration continues either
            ' way.
            System.Diagnostics.Debug.WriteLine("RegisterForDeviceNotifications = " & success)

            Try

                ' Fill an array with the device path names of all attached HIDs.
                deviceInfoSet = SetupDiGetClassDevs(hidGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

                memberIndex = 0

                ' The cbSize element of the deviceInterfaceData structure must be set to
                ' the structure's size in bytes. 
                ' The size is 28 bytes for 32-bit code and 32 bytes for 64-bit code.
                deviceInterfaceData.cbSize = Marshal.SizeOf(deviceInterfaceData)

                ' Each pass reads one interface; lastDevice becomes True once
                ' SetupDiEnumDeviceInterfaces runs past the end.
                Do
                    ' Begin with 0 and increment through the device information set until
                    ' no more devices are available.

                    ' Get information about the device's interface.
                    success = SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, hidGuid, memberIndex, deviceInterfaceData)

                    ' Find out if a device information set was retrieved.
                    If Not success Then
                        lastDevice = True
                    Else
                        '  A device is present.

                        ' Call SetupDiGetDeviceInterfaceDetail twice.
                        '   First, get the required buffer size.
                        '   Second, get the data.

                        ' Get the required buffer size. Ignore error 
                        ' 122 (ERROR_INSUFFICIENT_BUFFER), which is expected.
                        SetupDiGetDeviceInterfaceDetail(deviceInfoSet, deviceInterfaceData, _
                            IntPtr.Zero, 0, requiredSize, IntPtr.Zero)

                        ' Allocate memory for the DeviceInterfaceDetailData structure using the returned buffer size.
                        deviceInterfaceDetailData = Marshal.AllocHGlobal(requiredSize)
                        ' Store cbSize in the first bytes of the array. The number of bytes varies with 32- and 64-bit systems
                        Marshal.WriteInt32(deviceInterfaceDetailData, Convert.ToInt32(IIf(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8)))

                        ' Call SetupDiGetDeviceInterfaceDetail again.
                        ' This time, pass a pointer to DeviceInterfaceDetailData
                        ' and the returned required buffer size.
                        success = SetupDiGetDeviceInterfaceDetail(deviceInfoSet, deviceInterfaceData, _
                            deviceInterfaceDetailData, requiredSize, requiredSize, IntPtr.Zero)

                        ' Skip over cbsize (4 bytes) to get the address of the devicePathName.
                        Dim pdevicePathName As IntPtr = New IntPtr(deviceInterfaceDetailData.ToInt64 + 4)

                        ' Compare the device path name to that of this device
                        ' obtained by FindTheHid().
                        If Form1.ApmDevicePathName = Marshal.PtrToStringAuto(pdevicePathName) Then
                            ' A match enables the menus and reads the identity at once; the loop
                            ' still runs on through the remaining interfaces.
                            Form1.ApmDeviceDetected = True
                            Form1.LoadToolStripMenuItem.Enabled = True
                            Form1.SaveToolStripMenuItem1.Enabled = True
                            GetApmInfo()
                        End If
                        Marshal.FreeHGlobal(deviceInterfaceDetailData)
                        deviceInterfaceDetailData = IntPtr.Zero
                    End If
                    memberIndex = memberIndex + 1
                Loop Until lastDevice = True

            Catch ex As Exception
                Throw
            Finally
                ' Free the memory allocated previously by AllocHGlobal.
                If Not (deviceInterfaceDetailData = IntPtr.Zero) Then
                    Marshal.FreeHGlobal(deviceInterfaceDetailData)
                End If
                ' The device information set is destroyed here whether the loop ended normally or
                ' threw.
                If Not (deviceInfoSet = IntPtr.Zero) Then
                    SetupDiDestroyDeviceInfoList(deviceInfoSet)
                End If
            End Try

            ' The list entry only reports whether the stored path is present at this moment.
            If Not (Form1.ApmDeviceDetected) Then
                ' The device wasn't detected.
                Form1.ToolStripStatusLabel2.Text = "Disconnected"
                Form1.lstResults.Items.Add("My device removed.")
            Else
                Form1.ToolStripStatusLabel2.Text = "Connected"
                Form1.lstResults.Items.Add("My device attached.")
            End If
            Return Form1.ApmDeviceDetected
        Catch ex As Exception
            DisplayException("RegisterMyApm", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each interface found is written at devicePathName(memberIndex), so the array passed in needs
    ''' a slot for every HID interface present.
    ''' </summary>
    Friend Function FindDeviceFromGuid _
       (ByVal myGuid As System.Guid, ByRef devicePathName() As String) As Boolean

        ' ************************************************************************************************
        ' FindDeviceFromGuid uses a GUID to return an array of device path
        ' names of devices connected to the system.  
        '
        ' API function: SetupDiGetClassDevs
        '               SetupDiEnumDeviceInterfaces
        '               SetupDiDestroyDeviceInfoList
        '               SetupDiGetDeviceInterfaceDetail
        '
        ' Parameters:  myGuid - class GUID returned by calling HidD_GetHidGuid.
        '
        ' Returns:     devicePathName() Array of device path names for all connected devices matching the GUID.
        '              True if at least one device is found, False if not.
        ' *************************************************************************************************

        Dim deviceInfoSet As IntPtr
        Dim deviceFound As Boolean
        Dim deviceInterfaceData As SP_DEVICE_INTERFACE_DATA
        Dim deviceInterfaceDetailData As IntPtr
        Dim lastDevice As Boolean
        Dim memberIndex As Int32
        Dim requiredSize As Int32
        Dim success As Boolean


        Try
            ' Fill an array with the device path names of all attached devices
            ' that match the requested GUID.

            ' A device path name is required to open a handle to the device,
            deviceInfoSet = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

            deviceFound = False
            memberIndex = 0
            ' The cbSize element of the MyDeviceInterfaceData structure must be set to
            ' the structure's size in bytes. 
            ' The size is 28 bytes for 32-bit code and 32 bytes for 64-bit code.
            deviceInterfaceData.cbSize = Marshal.SizeOf(deviceInterfaceData)

            ' The loop ends when SetupDiEnumDeviceInterfaces fails for memberIndex; if that
            ' happens on the first call, no HID interface exists and the function returns False.
            Do
                ' Begin with 0 and increment through the device information set until
                ' no more devices are available.

                ' Get information about the device's interface.
                success = SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, deviceInterfaceData)

                ' Find out if a device information set was retrieved.
                If Not (success) Then
                    lastDevice = True

                Else
                    ' A device is present.

                    ' Call SetupDiGetDeviceInterfaceDetail twice.
                    '   First, get the required buffer size.
                    '   Second, get the data.

                    ' Get the required buffer size. Ignore error 
                    ' 122 (ERROR_INSUFFICIENT_BUFFER), which is expected.
                    SetupDiGetDeviceInterfaceDetail(deviceInfoSet, deviceInterfaceData, IntPtr.Zero, 0, requiredSize, IntPtr.Zero)

                    ' Allocate memory for the DeviceInterfaceDetailData structure using the returned buffer size.
                    deviceInterfaceDetailData = Marshal.AllocHGlobal(requiredSize)

                    ' Store cbSize in the first bytes of the array. The number of bytes varies with 32- and 64-bit systems
                    Marshal.WriteInt32(deviceInterfaceDetailData, Convert.ToInt32(IIf(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8)))

                    ' Call SetupDiGetDeviceInterfaceDetail again.
                    ' This time, pass a pointer to DetailDataBuffer
                    ' and the returned required buffer size.
                    success = SetupDiGetDeviceInterfaceDetail(deviceInfoSet, deviceInterfaceData, deviceInterfaceDetailData, requiredSize, requiredSize, IntPtr.Zero)

                    ' Skip over cbsize (4 bytes) to get the address of the devicePathName.
                    Dim pdevicePathName As IntPtr = New IntPtr(deviceInterfaceDetailData.ToInt64 + 4)

                    ' Get the String containing the devicePathName.
                    devicePathName(memberIndex) = Marshal.PtrToStringAuto(pdevicePathName)
                    Marshal.FreeHGlobal(deviceInterfaceDetailData)
                    deviceInterfaceDetailData = IntPtr.Zero

                    deviceFound = True
                End If

                ' Continue until all devices in the HID Class have been checked.
                memberIndex = memberIndex + 1

            Loop Until (lastDevice = True)

            Return deviceFound

        Catch ex As Exception
            Throw
        Finally
            ' Free the memory allocated previously by AllocHGlobal.
            If Not (deviceInterfaceDetailData = IntPtr.Zero) Then
                Marshal.FreeHGlobal(deviceInterfaceDetailData)
            End If
            If Not (deviceInfoSet = IntPtr.Zero) Then
                SetupDiDestroyDeviceInfoList(deviceInfoSet)
            End If

        End Try

    End Function

    Friend Function RegisterForDeviceNotifications _
           (ByVal devicePathName As String, _
           ByVal formHandle As IntPtr, _
           ByVal classGuid As Guid, _
           ByRef deviceNotificationHandle As IntPtr) As Boolean

        ' ************************************************************************************************
        '' A window receives messages when a device is attached or removed by 
        '' using RegisterDeviceNotification to request those messages.
        ''                        
        '' RegisterDeviceNotification requires a handle to the window requesting 
        '' the notifications and an Interface Class Guid.
        ''
        '' API function: RegisterDeviceNotification 
        ''
        '' In a Windows Forms form, an override of WndProc receives WM_DEVICECHANGE messages
        '' in the m.Msg member of its Message parameter. (See OnDeviceChange)
        '' 
        '' Parameters: devicePathName - path name of the device
        ''             formHandle -    handle to the window that will receive device events
        ''             classGuid -     device interface GUID
        ''             deviceNotificationHandle - returned device notification handle
        '' Returns:    Success (True or False)
        ''  
        ' ***************************************************************************************************

        Dim devBroadcastDeviceInterface As New DEV_BROADCAST_DEVICEINTERFACE
        Dim devBroadcastDeviceInterfaceBuffer As IntPtr
        Dim size As Int32

        Try
            ' Set the parameters in the Structure DEV_BROADCAST_DEVICEINTERFACE.
            ' RegisterDeviceNotification uses these to register for the correct device. 

            ' Set the size of the structure.
            size = Marshal.SizeOf(devBroadcastDeviceInterface)
            devBroadcastDeviceInterface.dbcc_size = size
            ' The device-interface type plus the class GUID request notifications for every
            ' interface of that class, not just this device, which is why OnDeviceChange still
            ' compares path names.
            devBroadcastDeviceInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
            devBroadcastDeviceInterface.dbcc_reserved = 0

            ' Set the GUID in the structure to the HIDClassGuid.
            devBroadcastDeviceInterface.dbcc_classguid = classGuid

            ' Allocate the buffer that holds the DEV_BROADCAST_DEVICEINTERFACE.
            devBroadcastDeviceInterfaceBuffer = Marshal.AllocHGlobal(size)

            ' Copy the structure's contents to the memory block.
            Marshal.StructureToPtr(devBroadcastDeviceInterface, devBroadcastDeviceInterfaceBuffer, True)

            ' Get the device notification handle from RegisterDeviceNotification.
            ' deviceNotificationHandle is used by StopReceivingDeviceNotifications.
            deviceNotificationHandle = RegisterDeviceNotification(formHandle, devBroadcastDeviceInterfaceBuffer, DEVICE_NOTIFY_WINDOW_HANDLE)

            ' Marshal data from the unmanaged block DevBroadcastDeviceInterfaceBuffer to
            ' the managed object DevBroadcastDeviceInterface
            Marshal.PtrToStructure(devBroadcastDeviceInterfaceBuffer, devBroadcastDeviceInterface)

            ' The handle stays in the ByRef deviceNotificationHandle for
            ' StopReceivingDeviceNotifications; a zero handle means registration failed.
            If (deviceNotificationHandle.ToInt64 = IntPtr.Zero.ToInt64) Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Throw
        Finally
            ' Free the memory allocated previously by AllocHGlobal.
            If Not (devBroadcastDeviceInterfaceBuffer = IntPtr.Zero) Then
                Marshal.FreeHGlobal(devBroadcastDeviceInterfaceBuffer)
            End If
        End Try
    End Function

    ''' <summary>
    ''' HidP_GetCaps below writes straight into the module-level Capabilities, so a call changes the
    ''' shared report sizes even before the caller assigns the returned copy.
    ''' </summary>
    Friend Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        ' ***********************************************************************************
        '' Set the properties of the Capabilities structure (Hid.dll).
        '' Returns: Capabilities
        ''
        '' API functions
        ''   HidD_FreePreparsedData
        ''   HidP_GetCaps
        ''   HidD_GetPreparsedData
        '' ***********************************************************************************

        Dim preparsedData As IntPtr
        Dim result As Int32
        Dim success As Boolean

        Try
            '' Get the preparsed data for the specified HID.
            '' Returns True on success, False on failure.
            success = HidD_GetPreparsedData(hidHandle, preparsedData)

            '' Retrieve the Capabilities data for the top-level collection.
            result = HidP_GetCaps(preparsedData, Capabilities)

        Catch ex As Exception
            DisplayException("GetDeviceCapabilities", ex)
            Throw
        Finally
            'Free the memory allocated previously by HidD_GetPreparsedData

            If Not (preparsedData = IntPtr.Zero) Then
                success = HidD_FreePreparsedData(preparsedData)
            End If
        End Try

        Return Capabilities

    End Function

    ''' <summary>
    ''' Queries the input buffer count for the module's hidHandle; the count stays local and is not
    ''' passed on.
    ''' </summary>
    Private Sub GetInputReportBufferSize()
        Dim numberOfInputBuffers As Integer
        Try
            GetNumberOfInputBuffers _
                (hidHandle, numberOfInputBuffers)

        Catch ex As Exception
            DisplayException("GetInputReportBufferSize", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' numberOfInputBuffers is filled by reference and only holds a reported value when the
    ''' function returns True.
    ''' </summary>
    Friend Function GetNumberOfInputBuffers _
        (ByVal hidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByRef numberOfInputBuffers As Integer) As Boolean

        ' ***********************************************************************************
        ' Retrieves the number of Input reports the host can store
        ' in the internal input report buffer.
        '
        ' Returns True on success, False on failure.
        '
        ' API function: HidD_GetNumInputBuffers
        ' ***********************************************************************************

        Try
            ' Get the number of report buffers.
            Dim success As Boolean = HidD_GetNumInputBuffers _
            (hidDeviceObject, numberOfInputBuffers)
            Return success

        Catch ex As Exception
            DisplayException("GetNumberOfInputBuffers", ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' FindTheHid calls this on the newly opened read handle, which discards any input reports
    ''' queued before the first command is sent.
    ''' </summary>
    Friend Function FlushQueue _
    (ByVal hidHandle As SafeFileHandle) As Boolean

        ' ***********************************************************************************
        '' Remove any input reports waiting in the buffer.
        ''
        '' API function: HidD_FlushQueue
        '' InPut Parameter: HidHandle
        '' Returns: True on success, False on failure.
        ' ***********************************************************************************

        Try
            Return HidD_FlushQueue(hidHandle)

        Catch ex As Exception
            DisplayException("FlushQueue", ex)
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Writes one fixed output report and starts an asynchronous read of the reply through
    ''' ReadInputReportDelegate; GetInputReportData runs when the read finishes and posts the
    ''' results to the form. Unlike UsbDataIO, the caller does not wait for the reply.
    ''' </summary>
    Private Sub ExchangeInputAndOutputReports()
        ' ***********************************************************************************
        ' Exchange Input and Output reports with the device.

        ' Uses: WriteFile, ReadFile

        ' WriteFile writes an Output report to the device.
        ' If the device receives an Output report after sending an Input report, 
        ' ReadFile returns the report.

        ' ***********************************************************************************

        Dim inputReportBuffer() As Byte = Nothing
        Dim outputReportBuffer() As Byte = Nothing

        Try
            Dim bytesWritten As Boolean = False
            Dim success As Boolean = False

            ' Both handles must already be open, as FindTheHid leaves them after a successful
            ' search.
            If writeHandle.IsInvalid = False And readHandle.IsInvalid = False Then
                ' The Files handles are both open.

                If (Capabilities.OutputReportByteLength > 0) Then

                    ' Write a report.

                    ' Set the size of the Output report buffer.
                    Array.Resize(outputReportBuffer, Capabilities.OutputReportByteLength)

                    ' Bytes after the first four remain zero from the resize.
                    outputReportBuffer(0) = 0 ' 0 = ReportID
                    outputReportBuffer(1) = 17
                    outputReportBuffer(2) = 1
                    outputReportBuffer(3) = 9

                    ' Create an instance of the OutputReportViaInterruptTransfer class. 
                    Dim writeControl As New OutputReportViaInterruptTransfer

                    ' Transmit a write request to the device.
                    bytesWritten = writeControl.Write(outputReportBuffer, writeHandle)

                    ' Display the result of the WriteFile request.
                    If bytesWritten = True Then
                        Form1.lstResults.Items.Add("An Output report has been written.")
                        Form1.lstResults.Items.Add(" Output Report ID: " & String.Format("{0:X2} ", outputReportBuffer(0)))
                        Form1.lstResults.Items.Add(" Output Report Data:")
                    Else
                        Form1.lstResults.Items.Add("The attempt to write an Output report has failed.")
                    End If
                Else
                    Form1.lstResults.Items.Add("The HID doesn't have an Output report.")
                End If

                ' Get an Input report.

                success = False

                If (Capabilities.InputReportByteLength > 0) Then

                    ' Set the size of the Input report buffer.
                    Array.Resize(inputReportBuffer, Capabilities.InputReportByteLength)

                    ' Define a delegate for the Read method and a BeginInvoke callback. 
                    Dim myInputReport As New InputReportViaInterruptTransfer
                    ' BeginInvoke runs Read on a thread-pool thread; the delegate itself is passed
                    ' as the state object so the callback can call EndInvoke on it.
                    Dim ReadDelegate As ReadInputReportDelegate = AddressOf myInputReport.Read
                    Dim asyncResult As IAsyncResult _
                                = ReadDelegate.BeginInvoke(hidHandle, readHandle, writeHandle, Form1.ApmDeviceDetected, inputReportBuffer, success, AddressOf GetInputReportData, ReadDelegate)

                    ' The GetInputReportData procedure runs when ReadFile gets an input report from the device or
                    ' returns with an error message.
                Else
                    Form1.lstResults.Items.Add("No attempt to read an Input report was made.")
                    Form1.lstResults.Items.Add("The HID doesn't have an Input report.")
                End If


            Else
                ' The device wasn't detected or can't be accessed.
                Form1.lstResults.Items.Add("Invalid handle. The device is probably a system mouse or keyboard.")
                Form1.lstResults.Items.Add("No attempt to write an Output report or read an Input report was made.")
            End If

        Catch ex As Exception
            DisplayException("ExchangeInputAndOutputReports", ex)
            Throw
        End Try
    End Sub

    Friend Sub PrepareForOverlappedTransfer(ByRef hidOverlapped As NativeOverlapped, ByRef eventObject As IntPtr)
        ' ***********************************************************************************
        '' Creates an event object for the overlapped structure used with asynchronous transfers.
        '
        ' API function:  CreateEvent
        ' ***********************************************************************************

        Try
            ' Set up the overlapped structure for a file transfer and
            ' get an event object to monitor when the transfer is complete.

            eventObject = CreateEvent(IntPtr.Zero, False, False, String.Empty)

            ' Offsets stay zero because HID reads have no file position; only the event handle
            ' matters.
            hidOverlapped.OffsetLow = 0
            hidOverlapped.OffsetHigh = 0
            hidOverlapped.EventHandle = eventObject

        Catch ex As Exception
            DisplayException("PrepareForOverlappedTransfer", ex)
            Throw
        End Try
    End Sub

    Private Sub GetInputReportData(ByVal ar As IAsyncResult)

        ' ***********************************************************************************
        '' This procedure runs when ReadFile gets a report back from the device.
        ''
        ''   ReadFile runs asynchronously due to using an Event object in the NativeOverlapped structure.
        ' ***********************************************************************************
        Dim inputReportBuffer() As Byte = Nothing
        Dim success As Boolean
        Try
            ' Complete the delegate call.
            Dim ReadDelegate As ReadInputReportDelegate = DirectCast(ar.AsyncState, ReadInputReportDelegate)
            ' EndInvoke copies Read's ByRef results back: the detection flag into
            ' Form1.ApmDeviceDetected, the report into inputReportBuffer and the success flag.
            ReadDelegate.EndInvoke(Form1.ApmDeviceDetected, inputReportBuffer, success, ar)

            ' Display data from the input report buffer.
            If ar.IsCompleted = True And success = True Then

                Form1.MyMarshalToForm("AddItemToListBox", "An Input report has been read.")
                Form1.MyMarshalToForm("AddItemToListBox", " Input Report ID: " & String.Format("{0:X2} ", inputReportBuffer(0)))
                Form1.MyMarshalToForm("AddItemToListBox", " Input Report Data:")

                ' Every byte after the report ID becomes one character through Chr, including any
                ' trailing zero bytes.
                Dim sKey As String = ""

                ' Build a string from the report bytes.
                For buffCount As Integer = 1 To UBound(inputReportBuffer)
                    sKey = sKey & Chr(inputReportBuffer(buffCount))
                Next buffCount
                Form1.MyMarshalToForm("AddItemToListBox", sKey)

            Else
                Form1.MyMarshalToForm("AddItemToListBox", "The attempt to read an Input report has failed.")
                Debug.Write("The attempt to read an Input report has failed")
            End If
            Form1.MyMarshalToForm("ScrollToBottomOfListBox", "")
            Form1.MyMarshalToForm("EnableCmdOnce", "")
        Catch ex As Exception
            DisplayException("GetInputReportData", ex)
            Throw
        End Try

    End Sub

    Public Sub AccessForm(ByVal action As String, ByVal formText As String)     ' Displays text in the results list
        ' ***********************************************************************************
        '' Performs the requested action on the form.
        '' The call comes from MyMarshalToForm in Form1.
        ' ***********************************************************************************

        Try
            ' Only AddItemToListBox is acted on; any other action string passes through without
            ' effect.
            Select Case action
                Case "AddItemToListBox"
                    Form1.lstResults.Items.Add(formText)
            End Select

        Catch ex As Exception
            DisplayException("AccessForm", ex)
            Throw
        End Try
    End Sub

    Friend Function DeviceNameMatch _
       (ByVal m As System.Windows.Forms.Message, _
       ByVal mydevicePathName As String) As Boolean

        ' ************************************************************************************************
        '' Compares two device path names.
        ''
        '' Parameters:  myDevicePathName = the device path name of a device
        ''  detected during enumeration.
        ''
        ''              m = the message generated when the system recognizes 
        ''   a request to change the device configuration.
        ''
        '' Returns: True on a match, False if not.
        '***********************************************************************************
        Dim result As Boolean
        Dim stringSize As Int32
        Dim name As String = ""

        Try

            ' The LParam parameter is a pointer to a DEV_BROADCAST_HDR structure. 

            ' The dbch_devicetype parameter indicates whether the device is a port, volume, or 
            ' other type of device. Only device interfaces are processed.

            ' The DEV_BROADCAST_DEVICEINTERFACE structure is the same as the DEV_BROADCAST_HDR,
            ' with additional fields that specify the GUID and device path name.

            Dim myDevBroadcastDeviceInterface As New DEV_BROADCAST_DEVICEINTERFACE_1()
            Dim dbh As New DEV_BROADCAST_HDR()

            ' Only the header is read first, since LParam may point at a broadcast for another
            ' device type with a different layout.
            Marshal.PtrToStructure(m.LParam, dbh)

            ' Other device types leave result False. For an interface broadcast, dbch_size covers
            ' the header and the UTF-16 name, so a dbch_size of 132, for example, gives (132 - 32)
            ' / 2 = 50 characters taken from the name array.
            If dbh.dbch_devicetype = DBT_DEVTYP_DEVICEINTERFACE Then

                ' Find out how big the name is.
                ' The dbch_size field contains the size of the header as well as the name.
                ' Dividing by 2 (Unicode) converts the value to characters. 
                stringSize = Convert.ToInt32((dbh.dbch_size - 32) / 2)

                ' Resize dbcc_name to hold the name.
                Array.Resize(myDevBroadcastDeviceInterface.dbcc_name, stringSize)

                ' Copy the Message structure to DeviceBroadcastDeviceInterface.
                Marshal.PtrToStructure(m.LParam, myDevBroadcastDeviceInterface)

                ' Build a new string from the characters in the array.
                name = New String(myDevBroadcastDeviceInterface.dbcc_name, 0, stringSize)

                ' Compare the name of the newly attached device with the name of the 
                ' device from FindTheHid (case-insensitive).

                If String.Compare(name, mydevicePathName, True) = 0 Then
                    result = True
                Else
                    result = False
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Releases what the module opened: each handle is closed only when it exists and is valid,
    ''' then the notification registration is removed, so it can run whether or not a device was
    ''' ever found.
    ''' </summary>
    Public Sub Shutdown()
        ' ***********************************************************************************
        '' Closes open handles.
        '' Unregisters for device notifications.
        ' ***********************************************************************************

        Try
            ' Close open handles.
            If (hidHandle IsNot Nothing) Then
                If (Not (hidHandle.IsInvalid)) Then
                    hidHandle.Close()
                End If
            End If

            If (readHandle IsNot Nothing) Then
                If (Not (readHandle.IsInvalid)) Then
                    readHandle.Close()
                End If
            End If

            If (writeHandle IsNot Nothing) Then
                If (Not (writeHandle.IsInvalid)) Then
                    writeHandle.Close()
                End If
            End If

            ' Stop receiving notifications.
            StopReceivingDeviceNotifications(deviceNotificationHandle)

        Catch ex As Exception
            DisplayException("Shutdown", ex)
            Throw
        End Try

    End Sub

    Friend Sub StopReceivingDeviceNotifications _
       (ByVal deviceNotificationHandle As IntPtr)

        ' ************************************************************************************************
        '' Stop getting messages about device attach and removal events.
        ''
        '' API function: UnregisterDeviceNotification
        '' Parameters: deviceNotificationHandle - the handle returned by
        '' RegisterDeviceNotification.
        ' ************************************************************************************************

        Try
            ' The API function returns a nonzero value on success and zero on failure.
            UnregisterDeviceNotification(deviceNotificationHandle)


        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Shows the exception message together with the module name and failing method in a message
    ''' box and writes the same text to the debug output; the callers in this module rethrow
    ''' afterwards.
    ''' </summary>
    Public Sub DisplayException(ByVal moduleName As String, _
                                ByVal e As Exception)

        ' Declare variables
        Dim ErrorMessage, Caption As String

        ErrorMessage = "Exception: " & e.Message & ControlChars.CrLf _
            & "Module: " & moduleName & ControlChars.CrLf _
            & "Method: " & e.TargetSite.Name
        Caption = "Unexpected Exception"

        ' Display message.
        MessageBox.Show(ErrorMessage, Caption, MessageBoxButtons.OK)

        ' Debugging information.
        Debug.Write(ErrorMessage)

    End Sub

#End Region

    ''' <summary>
    ''' Unpacks Form1.DevMemImgWorking into the form's controls, the reverse of
    ''' TransferFormToDevMemImgWorking. Bytes 0 to 6 are bit fields in which pairs of bits pick one
    ''' of four radio buttons and single bits set check boxes or two-way choices; byte 7 is a
    ''' thermocouple index; text fields are four single-byte characters; bytes 26 to 29 are signed
    ''' 16-bit values; most numbers are 4-byte floats read with Convert_Array_To_Double.
    ''' </summary>
    Public Sub TransferDevMemImgWorkingToForm()
        Dim ix As Int16
        Dim MyTempLong As Int64

        ' Bits 3 and 2 of byte 0 pick one of four buttons: both set gives RadioButton8, bit 3
        ' alone RadioButton7, bit 2 alone RadioButton5, neither RadioButton6.
        ' TransferFormToDevMemImgWorking writes the matching codes &HC, &H8, &H4 and 0.
        If (Form1.DevMemImgWorking(0) And &H8) <> 0 Then
            If (Form1.DevMemImgWorking(0) And &H4) <> 0 Then
                Form1.RadioButton8.Checked = True
            Else
                Form1.RadioButton7.Checked = True
            End If
        Else
            If (Form1.DevMemImgWorking(0) And &H4) <> 0 Then
                Form1.RadioButton5.Checked = True
            Else
                Form1.RadioButton6.Checked = True
            End If
        End If

        ' CheckBox8 is shown checked only when bit 4 (CheckBox7) is also set; with bit 4 clear
        ' both boxes are cleared even if bit 5 is set.
        If (Form1.DevMemImgWorking(0) And &H10) <> 0 Then
            If (Form1.DevMemImgWorking(0) And &H20) <> 0 Then
                Form1.CheckBox8.Checked = True
            Else
                Form1.CheckBox8.Checked = False
            End If
            Form1.CheckBox7.Checked = True
        Else
            Form1.CheckBox7.Checked = False
            Form1.CheckBox8.Checked = False
        End If

        ' This bit chooses between two thermocouple buttons, but byte 7 is decoded further down
        ' and sets the final choice.
        If (Form1.DevMemImgWorking(0) And &H40) <> 0 Then
            Form1.RB_Thermo_Type_E.Checked = True
        Else
            Form1.RB_Thermo_Type_B.Checked = True
        End If

        If (Form1.DevMemImgWorking(0) And &H80) <> 0 Then
            Form1.RB_NRF_50.Checked = True
        Else
            Form1.RB_NRF_60.Checked = True
        End If

        ' Same two-bit pattern for byte 1: 3 gives RB_DP0, 2 RB_DP1, 1 RB_DP2 and 0 RB_DP3.
        If (Form1.DevMemImgWorking(1) And &H2) <> 0 Then
            If (Form1.DevMemImgWorking(1) And &H1) <> 0 Then
                Form1.RB_DP0.Checked = True
            Else
                Form1.RB_DP1.Checked = True
            End If
        Else
            If (Form1.DevMemImgWorking(1) And &H1) <> 0 Then
                Form1.RB_DP2.Checked = True
            Else
                Form1.RB_DP3.Checked = True
            End If
        End If
        ' Bit 2 of byte 1 is not shown on the form; TransferFormToDevMemImgWorking sets it from
        ' the bargraph label choice.
        If (Form1.DevMemImgWorking(1) And &H8) <> 0 Then
            Form1.RB_U_F.Checked = True
        Else
            Form1.RB_U_C.Checked = True
        End If
        ' Byte 2 follows the same layout as byte 4: bits 0 and 3 and the pair in bits 5 and 6
        ' drive radio buttons, bits 2, 4 and 7 drive check boxes.
        If (Form1.DevMemImgWorking(2) And &H1) <> 0 Then
            Form1.RadioButton19.Checked = True
        Else
            Form1.RadioButton20.Checked = True
        End If
        If (Form1.DevMemImgWorking(2) And &H4) <> 0 Then
            Form1.CheckBox1.Checked = True
        Else
            Form1.CheckBox1.Checked = False
        End If
        If (Form1.DevMemImgWorking(2) And &H8) <> 0 Then
            Form1.RadioButton21.Checked = True
        Else
            Form1.RadioButton22.Checked = True
        End If
        If (Form1.DevMemImgWorking(2) And &H10) <> 0 Then
            Form1.CheckBox2.Checked = True
        Else
            Form1.CheckBox2.Checked = False
        End If
        ' Bit 6 is the high bit of this pair: bits 6 and 5 both set give RadioButton23, bit 6
        ' alone RadioButton24, bit 5 alone RadioButton25, neither RadioButton26, matching &H60,
        ' &H40 and &H20 in the packing code.
        If (Form1.DevMemImgWorking(2) And &H40) <> 0 Then
            If (Form1.DevMemImgWorking(2) And &H20) <> 0 Then
                Form1.RadioButton23.Checked = True
            Else
                Form1.RadioButton24.Checked = True
            End If
        Else
            If (Form1.DevMemImgWorking(2) And &H20) <> 0 Then
                Form1.RadioButton25.Checked = True
            Else
                Form1.RadioButton26.Checked = True
            End If
        End If
        If (Form1.DevMemImgWorking(2) And &H80) <> 0 Then
            Form1.CheckBox3.Checked = True
        Else
            Form1.CheckBox3.Checked = False
        End If
        If (Form1.DevMemImgWorking(4) And &H1) <> 0 Then
            Form1.RadioButton49.Checked = True
        Else
            Form1.RadioButton50.Checked = True
        End If
        If (Form1.DevMemImgWorking(4) And &H4) <> 0 Then
            Form1.CheckBox6.Checked = True
        Else
            Form1.CheckBox6.Checked = False
        End If
        If (Form1.DevMemImgWorking(4) And &H8) <> 0 Then
            Form1.RadioButton45.Checked = True
        Else
            Form1.RadioButton46.Checked = True
        End If
        If (Form1.DevMemImgWorking(4) And &H10) <> 0 Then
            Form1.CheckBox5.Checked = True
        Else
            Form1.CheckBox5.Checked = False
        End If
        ' Byte 4 bits 6 and 5 use the same coding as byte 2: &H60 gives RadioButton41, &H40
        ' RadioButton42, &H20 RadioButton43 and 0 RadioButton44.
        If (Form1.DevMemImgWorking(4) And &H40) <> 0 Then
            If (Form1.DevMemImgWorking(4) And &H20) <> 0 Then
                Form1.RadioButton41.Checked = True
            Else
                Form1.RadioButton42.Checked = True
            End If
        Else
            If (Form1.DevMemImgWorking(4) And &H20) <> 0 Then
                Form1.RadioButton43.Checked = True
            Else
                Form1.RadioButton44.Checked = True
            End If
        End If
        If (Form1.DevMemImgWorking(4) And &H80) <> 0 Then
            Form1.CheckBox4.Checked = True
        Else
            Form1.CheckBox4.Checked = False
        End If
        If (Form1.DevMemImgWorking(6) And &H1) <> 0 Then
            Form1.CheckBox9.Checked = True
        Else
            Form1.CheckBox9.Checked = False
        End If
        If (Form1.DevMemImgWorking(6) And &H2) <> 0 Then
            Form1.CheckBox10.Checked = True
        Else
            Form1.CheckBox10.Checked = False
        End If
        ' Values 0 to 7 select one thermocouple button each and any other value falls back to type
        ' B; this overrides the choice made from bit 6 of byte 0.
        Select Case Form1.DevMemImgWorking(7)
            Case 0
                Form1.RB_Thermo_Type_B.Checked = True
            Case 1
                Form1.RB_Thermo_Type_E.Checked = True
            Case 2
                Form1.RB_Thermo_Type_J.Checked = True
            Case 3
                Form1.RB_Thermo_Type_K.Checked = True
            Case 4
                Form1.RB_Thermo_Type_N.Checked = True
            Case 5
                Form1.RB_Thermo_Type_R.Checked = True
            Case 6
                Form1.RB_Thermo_Type_S.Checked = True
            Case 7
                Form1.RB_Thermo_Type_T.Checked = True
            Case Else
                Form1.RB_Thermo_Type_B.Checked = True
        End Select
        ' Each byte becomes one character through Chr; TransferFormToDevMemImgWorking turns the
        ' four characters of TB_Disp_Message back into bytes 16 to 19.
        Form1.TB_Disp_Message.Text = Chr(Form1.DevMemImgWorking(16)) & Chr(Form1.DevMemImgWorking(17)) & Chr(Form1.DevMemImgWorking(18)) & Chr(Form1.DevMemImgWorking(19))
        ' Bytes 26 and 27 form a little-endian 16-bit value made signed by subtracting 65536 from
        ' large results. Example: low 56 and high 255 give 255 * 256 + 56 = 65336, minus 65536 =
        ' -200.
        MyTempLong = Form1.DevMemImgWorking(27) * 256 + Form1.DevMemImgWorking(26)
        If MyTempLong >= 32768 Then
            MyTempLong = MyTempLong - 65536
        End If
        Form1.TextBox2.Text = Format(MyTempLong, "###0")
        MyTempLong = Form1.DevMemImgWorking(29) * 256 + Form1.DevMemImgWorking(28)
        If MyTempLong >= 32768 Then
            MyTempLong = MyTempLong - 65536
        End If
        Form1.TextBox1.Text = Format(MyTempLong, "###0")
        ' Bytes 54, 59, 107 and 155 go into their track bars without clamping, so they must
        ' already lie in each bar's range or the Value setter throws; bytes 55 to 57, 106 and 154
        ' are clamped first and the clamped value is written back into the image.
        Form1.TrackBar1.Value = Form1.DevMemImgWorking(54)
        If Form1.DevMemImgWorking(55) > Form1.TrackBar5.Maximum Then Form1.DevMemImgWorking(55) = Form1.TrackBar5.Maximum
        If Form1.DevMemImgWorking(55) < Form1.TrackBar5.Minimum Then Form1.DevMemImgWorking(55) = Form1.TrackBar5.Minimum
        Form1.TrackBar5.Value = Form1.DevMemImgWorking(55)
        If Form1.DevMemImgWorking(56) > Form1.TrackBar4.Maximum Then Form1.DevMemImgWorking(56) = Form1.TrackBar4.Maximum
        If Form1.DevMemImgWorking(56) < Form1.TrackBar4.Minimum Then Form1.DevMemImgWorking(56) = Form1.TrackBar4.Minimum
        Form1.TrackBar4.Value = Form1.DevMemImgWorking(56)
        If Form1.DevMemImgWorking(57) > Form1.TrackBar6.Maximum Then Form1.DevMemImgWorking(57) = Form1.TrackBar6.Maximum
        If Form1.DevMemImgWorking(57) < Form1.TrackBar6.Minimum Then Form1.DevMemImgWorking(57) = Form1.TrackBar6.Minimum
        Form1.TrackBar6.Value = Form1.DevMemImgWorking(57)
        Form1.TrackBar7.Value = Form1.DevMemImgWorking(59)
        ' Readout text for TextOp1 comes from bytes 64 to 67, one character each.
        Form1.TextOp1.Text = Chr(Form1.DevMemImgWorking(64)) & Chr(Form1.DevMemImgWorking(65)) & Chr(Form1.DevMemImgWorking(66)) & Chr(Form1.DevMemImgWorking(67))
        ' Floats at 74 and 78 fill TextBox9 and TextBox10, then the four set points at 82 to 94
        ' and the two limits at 98 and 102.
        Form1.TextBox9.Text = Convert_Array_To_Double(74)
        Form1.TextBox10.Text = Convert_Array_To_Double(78)
        TransferDevMemImgWorkingToFormAlarm(0)
        UpdateScrollBarValues()
        Form1.TrackBar8.Value = Form1.DevMemImgWorking(107)
        Form1.TextOp2.Text = Chr(Form1.DevMemImgWorking(112)) & Chr(Form1.DevMemImgWorking(113)) & Chr(Form1.DevMemImgWorking(114)) & Chr(Form1.DevMemImgWorking(115))
        Form1.TextBox12.Text = Convert_Array_To_Double(122)
        Form1.TextBox11.Text = Convert_Array_To_Double(126)
        TransferDevMemImgWorkingToFormAlarm(1)
        Form1.TrackBar9.Value = Form1.DevMemImgWorking(155)
        ' Twenty linearisation inputs start at byte 184 and twenty outputs at 264, four bytes
        ' each; point 5, for example, is read from 204 and 284.
        For ix = 0 To 19
            Get_Lin_In_Ref(ix).Text = Convert_Array_To_Double(184 + 4 * ix)
        Next ix
        For ix = 0 To 19
            Get_Lin_Out_Ref(ix).Text = Convert_Array_To_Double(264 + 4 * ix)
        Next ix
        ' Byte 504 holds the point count minus one: a stored 1 to 19 gives Track_Scale_NoDataPnts values 2
        ' to 20, and anything else, including 0, gives 20.
        If (Form1.DevMemImgWorking(504) >= 1) And (Form1.DevMemImgWorking(504) <= 19) Then
            Form1.Track_Scale_NoDataPnts.Value = Form1.DevMemImgWorking(504) + 1
        Else
            Form1.Track_Scale_NoDataPnts.Value = 20
        End If

        ' With the controls set, ShowLinearPointsInUse shows the rows for the active points and
        ' validates them.
        Form1.UpdateWorkingUnits()
        ShowLinearPointsInUse()
    End Sub

    ''' <summary>
    ''' Packs the form into Form1.DevMemImgWorking, the reverse of TransferDevMemImgWorkingToForm.
    ''' Bytes 0 to 6 are cleared and rebuilt from the controls with Or, and several text boxes are
    ''' normalised in place first (limits and set points reordered, equal limits reset) so the form
    ''' and the image agree. Derived data is computed too: bargraph label text, relay set points
    ''' from limits and a percentage, and slope and intercept for each linearisation segment.
    ''' </summary>
    Public Sub TransferFormToDevMemImgWorking()
        Dim ix As Int16
        Dim Temp_Str_lt As String
        Dim MyTempLong As Int64
        Dim temp_Value As Double

        ' Clearing bytes 0 to 6 first makes every flag not set below end up 0, so these bytes
        ' depend only on the current controls.
        Form1.DevMemImgWorking(0) = 0
        Form1.DevMemImgWorking(1) = 0
        Form1.DevMemImgWorking(2) = 0
        Form1.DevMemImgWorking(3) = 0
        Form1.DevMemImgWorking(4) = 0
        Form1.DevMemImgWorking(5) = 0
        Form1.DevMemImgWorking(6) = 0
        ' Mirrors the decode: RadioButton8 writes &HC, RadioButton7 &H8, RadioButton5 &H4 and
        ' RadioButton6 nothing.
        If Form1.RadioButton8.Checked Then
            Form1.DevMemImgWorking(0) = Form1.DevMemImgWorking(0) Or &HC
        Else
            If Form1.RadioButton7.Checked Then
                Form1.DevMemImgWorking(0) = Form1.DevMemImgWorking(0) Or &H8
            Else
                If Form1.RadioButton5.Checked Then
                    Form1.DevMemImgWorking(0) = Form1.DevMemImgWorking(0) Or &H4
                End If
            End If
        End If
        If Form1.CheckBox7.Checked Then
            Form1.DevMemImgWorking(0) = Form1.DevMemImgWorking(0) Or &H10
        End If

        If Form1.CheckBox8.Checked Then
            Form1.DevMemImgWorking(0) = Form1.DevMemImgWorking(0) Or &H20
        End If
        If Form1.RB_Thermo_Type_E.Checked Then
            Form1.DevMemImgWorking(0) = Form1.DevMemImgWorking(0) Or &H40
        End If
        If Form1.RB_NRF_50.Checked Then
            Form1.DevMemImgWorking(0) = Form1.DevMemImgWorking(0) Or &H80
        End If
        If Form1.RB_DP0.Checked Then
            Form1.DevMemImgWorking(1) = Form1.DevMemImgWorking(1) Or &H3
        Else
            If Form1.RB_DP1.Checked Then
                Form1.DevMemImgWorking(1) = Form1.DevMemImgWorking(1) Or &H2
            Else
                If Form1.RB_DP2.Checked Then
                    Form1.DevMemImgWorking(1) = Form1.DevMemImgWorking(1) Or &H1
                End If
            End If
        End If
        If Form1.RB_U_F.Checked Then
            Form1.DevMemImgWorking(1) = Form1.DevMemImgWorking(1) Or &H8
        End If
        If Form1.RadioButton19.Checked Then
            Form1.DevMemImgWorking(2) = Form1.DevMemImgWorking(2) Or &H1
        End If
        If Form1.CheckBox1.Checked Then
            Form1.DevMemImgWorking(2) = Form1.DevMemImgWorking(2) Or &H4
        End If
        If Form1.RadioButton21.Checked Then
            Form1.DevMemImgWorking(2) = Form1.DevMemImgWorking(2) Or &H8
        End If
        If Form1.CheckBox2.Checked Then
            Form1.DevMemImgWorking(2) = Form1.DevMemImgWorking(2) Or &H10
        End If
        If Form1.RadioButton23.Checked Then
            Form1.DevMemImgWorking(2) = Form1.DevMemImgWorking(2) Or &H60
        Else
            If Form1.RadioButton24.Checked Then
                Form1.DevMemImgWorking(2) = Form1.DevMemImgWorking(2) Or &H40
            Else
                If Form1.RadioButton25.Checked Then
                    Form1.DevMemImgWorking(2) = Form1.DevMemImgWorking(2) Or &H20
                End If
            End If
        End If
        If Form1.CheckBox3.Checked Then
            Form1.DevMemImgWorking(2) = Form1.DevMemImgWorking(2) Or &H80
        End If
        If Form1.RadioButton49.Checked Then
            Form1.DevMemImgWorking(4) = Form1.DevMemImgWorking(4) Or &H1
        End If
        If Form1.CheckBox6.Checked Then
            Form1.DevMemImgWorking(4) = Form1.DevMemImgWorking(4) Or &H4
        End If
        If Form1.RadioButton45.Checked Then
            Form1.DevMemImgWorking(4) = Form1.DevMemImgWorking(4) Or &H8
        End If
        If Form1.CheckBox5.Checked Then
            Form1.DevMemImgWorking(4) = Form1.DevMemImgWorking(4) Or &H10
        End If
        If Form1.RadioButton41.Checked Then
            Form1.DevMemImgWorking(4) = Form1.DevMemImgWorking(4) Or &H60
        Else
            If Form1.RadioButton42.Checked Then
                Form1.DevMemImgWorking(4) = Form1.DevMemImgWorking(4) Or &H40
            Else
                If Form1.RadioButton43.Checked Then
                    Form1.DevMemImgWorking(4) = Form1.DevMemImgWorking(4) Or &H20
                End If
            End If
        End If
        If Form1.CheckBox4.Checked Then
            Form1.DevMemImgWorking(4) = Form1.DevMemImgWorking(4) Or &H80
        End If
        If Form1.CheckBox9.Checked Then
            Form1.DevMemImgWorking(6) = Form1.DevMemImgWorking(6) Or &H1
        End If
        If Form1.CheckBox10.Checked Then
            Form1.DevMemImgWorking(6) = Form1.DevMemImgWorking(6) Or &H2
        End If
        ' Byte 7 becomes the index of the checked thermocouple button; when none of B to S is
        ' checked, 7 is written.
        If Form1.RB_Thermo_Type_B.Checked Then
            Form1.DevMemImgWorking(7) = 0
        Else
            If Form1.RB_Thermo_Type_E.Checked Then
                Form1.DevMemImgWorking(7) = 1
            Else
                If Form1.RB_Thermo_Type_J.Checked Then
                    Form1.DevMemImgWorking(7) = 2
                Else
                    If Form1.RB_Thermo_Type_K.Checked Then
                        Form1.DevMemImgWorking(7) = 3
                    Else
                        If Form1.RB_Thermo_Type_N.Checked Then
                            Form1.DevMemImgWorking(7) = 4
                        Else
                            If Form1.RB_Thermo_Type_R.Checked Then
                                Form1.DevMemImgWorking(7) = 5
                            Else
                                If Form1.RB_Thermo_Type_S.Checked Then
                                    Form1.DevMemImgWorking(7) = 6
                                Else
                                    Form1.DevMemImgWorking(7) = 7
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Each of the first four characters of TB_Disp_Message becomes one byte; the text needs at least
        ' four characters, since Mid past the end yields an empty string that Asc rejects.
        Form1.DevMemImgWorking(16) = Asc(Mid(Form1.TB_Disp_Message.Text, 1, 1))
        Form1.DevMemImgWorking(17) = Asc(Mid(Form1.TB_Disp_Message.Text, 2, 1))
        Form1.DevMemImgWorking(18) = Asc(Mid(Form1.TB_Disp_Message.Text, 3, 1))
        Form1.DevMemImgWorking(19) = Asc(Mid(Form1.TB_Disp_Message.Text, 4, 1))
        ' Bytes 20 to 25 hold TrackBar1's value twice in one of three pairs chosen by the byte 0
        ' mode: 24 and 25 for RadioButton8, 22 and 23 for RadioButton7, 20 and 21 for
        ' RadioButton5; with RadioButton6 all six stay 0.
        Form1.DevMemImgWorking(20) = 0
        Form1.DevMemImgWorking(21) = 0
        Form1.DevMemImgWorking(22) = 0
        Form1.DevMemImgWorking(23) = 0
        Form1.DevMemImgWorking(24) = 0
        Form1.DevMemImgWorking(25) = 0
        If Form1.RadioButton8.Checked Then
            Form1.DevMemImgWorking(24) = Form1.TrackBar1.Value
            Form1.DevMemImgWorking(25) = Form1.TrackBar1.Value
        Else
            If Form1.RadioButton7.Checked Then
                Form1.DevMemImgWorking(22) = Form1.TrackBar1.Value
                Form1.DevMemImgWorking(23) = Form1.TrackBar1.Value
            Else
                If Form1.RadioButton5.Checked Then
                    Form1.DevMemImgWorking(20) = Form1.TrackBar1.Value
                    Form1.DevMemImgWorking(21) = Form1.TrackBar1.Value
                End If
            End If
        End If
        ' With CheckBox10 checked the minimum is forced to the negative of the maximum, so a
        ' maximum of 200 gives -200.
        If Form1.CheckBox10.Checked Then
            Form1.TextBox1.Text = -(CDbl_Chk(Form1.TextBox2.Text))
        End If
        ' Equal limits are rejected and replaced by 600 and 0 before anything is stored.
        If CDbl_Chk(Form1.TextBox2.Text) = CDbl_Chk(Form1.TextBox1.Text) Then
            MsgBox("Custom Max and Min values are the same, Not allowed", MsgBoxStyle.Critical, "Error")
            Form1.TextBox2.Text = 600
            Form1.TextBox1.Text = 0
        End If
        ' Swapping the texts leaves the larger value in TextBox2.
        If CDbl_Chk(Form1.TextBox2.Text) < CDbl_Chk(Form1.TextBox1.Text) Then
            Temp_Str_lt = Form1.TextBox2.Text
            Form1.TextBox2.Text = Form1.TextBox1.Text
            Form1.TextBox1.Text = Temp_Str_lt
        End If
        ' Assigning the Double to an Int64 rounds it to a whole number. The low byte goes to 26
        ' and the high byte to 27: for -200, -200 And &HFF = 56 and Int(-200 / 256) = -1, And &HFF
        ' = 255, which the decode turns back into -200.
        MyTempLong = CDbl_Chk(Form1.TextBox2.Text)
        Form1.DevMemImgWorking(26) = MyTempLong And &HFF
        Form1.DevMemImgWorking(27) = Int(MyTempLong / 256) And &HFF
        MyTempLong = CDbl_Chk(Form1.TextBox1.Text)
        Form1.DevMemImgWorking(28) = MyTempLong And &HFF
        Form1.DevMemImgWorking(29) = Int(MyTempLong / 256) And &HFF
        ' Bytes 30 to 45 hold the 16-character bargraph label: one of two fixed strings when
        ' CheckBox9 is checked, chosen by CheckBox10, or the text from FindBestBarText otherwise.
        If Form1.CheckBox9.Checked Then ' Custom Units soft Key
            If Form1.CheckBox10.Checked Then ' "0 100 " Soft Key
                Form1.DevMemImgWorking(30) = 49 '"1"
                Form1.DevMemImgWorking(31) = 48 '"0"
                Form1.DevMemImgWorking(32) = 48 '"0"
                Form1.DevMemImgWorking(33) = 32 '" "
                Form1.DevMemImgWorking(34) = 32 '" "
                Form1.DevMemImgWorking(35) = 53 '"5"
                Form1.DevMemImgWorking(36) = 48 '"0"
                Form1.DevMemImgWorking(37) = 32 '" "
                Form1.DevMemImgWorking(38) = 32 '" "
                Form1.DevMemImgWorking(39) = 48 '"0"
                Form1.DevMemImgWorking(40) = 45 '"-" 
                Form1.DevMemImgWorking(41) = 53 '"5"
                Form1.DevMemImgWorking(42) = 48 '"0"
                Form1.DevMemImgWorking(43) = 49 '"1"
                Form1.DevMemImgWorking(44) = 48 '"0"
                Form1.DevMemImgWorking(45) = 48 '"0" 
            Else ' Soft Key is "0 500 "
                Form1.DevMemImgWorking(30) = 49 '"1"
                Form1.DevMemImgWorking(31) = 48 '"0"
                Form1.DevMemImgWorking(32) = 48 '"0"
                Form1.DevMemImgWorking(33) = 32 '" "
                Form1.DevMemImgWorking(34) = 32 '" "
                Form1.DevMemImgWorking(35) = 55 '"7"
                Form1.DevMemImgWorking(36) = 53 '"5"
                Form1.DevMemImgWorking(37) = 32 '" "
                Form1.DevMemImgWorking(38) = 53 '"5"
                Form1.DevMemImgWorking(39) = 48 '"0"
                Form1.DevMemImgWorking(40) = 32 '" "
                Form1.DevMemImgWorking(41) = 50 '"2"
                Form1.DevMemImgWorking(42) = 53 '"5"
                Form1.DevMemImgWorking(43) = 48 '"0"
                Form1.DevMemImgWorking(44) = 32 '" "
                Form1.DevMemImgWorking(45) = 32 '" "
            End If
        Else
            ' Auto select Max min values for the bargraph text.
            If Form1.CheckBox10.Checked Then
            Else
            End If
            ' FindBestBarText returns 17 characters: a flag character and then the 16 label
            ' characters copied into bytes 30 to 45. Example: maximum 100 and minimum 0 give a
            ' space flag and the label " 100 75 50 250  ".
            Temp_Str_lt = FindBestBarText(CDbl_Chk(Form1.TextBox2.Text), CDbl_Chk(Form1.TextBox1.Text))
            Form1.DevMemImgWorking(30) = Asc(Mid(Temp_Str_lt, 2, 1))
            Form1.DevMemImgWorking(31) = Asc(Mid(Temp_Str_lt, 3, 1))
            Form1.DevMemImgWorking(32) = Asc(Mid(Temp_Str_lt, 4, 1))
            Form1.DevMemImgWorking(33) = Asc(Mid(Temp_Str_lt, 5, 1))
            Form1.DevMemImgWorking(34) = Asc(Mid(Temp_Str_lt, 6, 1))
            Form1.DevMemImgWorking(35) = Asc(Mid(Temp_Str_lt, 7, 1))
            Form1.DevMemImgWorking(36) = Asc(Mid(Temp_Str_lt, 8, 1))
            Form1.DevMemImgWorking(37) = Asc(Mid(Temp_Str_lt, 9, 1))
            Form1.DevMemImgWorking(38) = Asc(Mid(Temp_Str_lt, 10, 1))
            Form1.DevMemImgWorking(39) = Asc(Mid(Temp_Str_lt, 11, 1))
            Form1.DevMemImgWorking(40) = Asc(Mid(Temp_Str_lt, 12, 1))
            Form1.DevMemImgWorking(41) = Asc(Mid(Temp_Str_lt, 13, 1))
            Form1.DevMemImgWorking(42) = Asc(Mid(Temp_Str_lt, 14, 1))
            Form1.DevMemImgWorking(43) = Asc(Mid(Temp_Str_lt, 15, 1))
            Form1.DevMemImgWorking(44) = Asc(Mid(Temp_Str_lt, 16, 1))
            Form1.DevMemImgWorking(45) = Asc(Mid(Temp_Str_lt, 17, 1))
            ' An "X" flag means the labels for one tenth of the range were chosen, and bit 2 of
            ' byte 1 records that choice.
            If Mid(Temp_Str_lt, 1, 1) = "X" Then Form1.DevMemImgWorking(1) = Form1.DevMemImgWorking(1) Or &H4
        End If
        ' Bytes 46 to 53 and 60 to 63 are written as the constants 1, 0 and 0 whatever the form
        ' shows.
        Convert_Double_To_Array(1, 46)
        Convert_Double_To_Array(0, 50)
        Form1.DevMemImgWorking(54) = Form1.TrackBar1.Value
        Form1.DevMemImgWorking(55) = Form1.TrackBar5.Value
        Form1.DevMemImgWorking(56) = Form1.TrackBar4.Value
        Form1.DevMemImgWorking(57) = Form1.TrackBar6.Value
        ' Byte 58 is 2 to the power of TrackBar7 minus 1, raised to 1 when that gives 0: TrackBar7
        ' = 5 gives 31, TrackBar7 = 0 gives 0 and then 1. Byte 59 keeps the raw position so the
        ' decode can restore the track bar.
        Form1.DevMemImgWorking(58) = 2 ^ Form1.TrackBar7.Value - 1
        If Form1.DevMemImgWorking(58) = 0 Then Form1.DevMemImgWorking(58) = 1
        Form1.DevMemImgWorking(59) = Form1.TrackBar7.Value
        Convert_Double_To_Array(0, 60)
        ' Static Readouts    
        Form1.DevMemImgWorking(64) = Asc(Mid(Form1.TextOp1.Text, 1, 1))
        Form1.DevMemImgWorking(65) = Asc(Mid(Form1.TextOp1.Text, 2, 1))
        Form1.DevMemImgWorking(66) = Asc(Mid(Form1.TextOp1.Text, 3, 1))
        Form1.DevMemImgWorking(67) = Asc(Mid(Form1.TextOp1.Text, 4, 1))
        Form1.DevMemImgWorking(68) = 0
        Form1.DevMemImgWorking(69) = 0
        Form1.DevMemImgWorking(70) = 0
        Form1.DevMemImgWorking(71) = 0
        Form1.DevMemImgWorking(72) = 0
        Form1.DevMemImgWorking(73) = 0
        ' Bytes 68 to 73 use the same three-pair scheme for TrackBar8, chosen by RadioButton23, 24
        ' or 25.
        If Form1.RadioButton23.Checked Then
            Form1.DevMemImgWorking(72) = Form1.TrackBar8.Value
            Form1.DevMemImgWorking(73) = Form1.TrackBar8.Value
        Else
            If Form1.RadioButton24.Checked Then
                Form1.DevMemImgWorking(70) = Form1.TrackBar8.Value
                Form1.DevMemImgWorking(71) = Form1.TrackBar8.Value
            Else
                If Form1.RadioButton25.Checked Then
                    Form1.DevMemImgWorking(68) = Form1.TrackBar8.Value
                    Form1.DevMemImgWorking(69) = Form1.TrackBar8.Value
                End If
            End If
        End If
        Convert_Double_To_Array(CDbl_Chk(Form1.TextBox9.Text), 74)
        Convert_Double_To_Array(CDbl_Chk(Form1.TextBox10.Text), 78)
        TransferFormToDevMemImgWorkingAlarm(0)
        Form1.DevMemImgWorking(107) = Form1.TrackBar8.Value
        Form1.DevMemImgWorking(112) = Asc(Mid(Form1.TextOp2.Text, 1, 1))
        Form1.DevMemImgWorking(113) = Asc(Mid(Form1.TextOp2.Text, 2, 1))
        Form1.DevMemImgWorking(114) = Asc(Mid(Form1.TextOp2.Text, 3, 1))
        Form1.DevMemImgWorking(115) = Asc(Mid(Form1.TextOp2.Text, 4, 1))
        Form1.DevMemImgWorking(116) = 0
        Form1.DevMemImgWorking(117) = 0
        Form1.DevMemImgWorking(118) = 0
        Form1.DevMemImgWorking(119) = 0
        Form1.DevMemImgWorking(120) = 0
        Form1.DevMemImgWorking(121) = 0
        ' Bytes 116 to 121 repeat the pair scheme for TrackBar9, chosen by RadioButton41, 42 or
        ' 43.
        If Form1.RadioButton41.Checked Then
            Form1.DevMemImgWorking(120) = Form1.TrackBar9.Value
            Form1.DevMemImgWorking(121) = Form1.TrackBar9.Value
        Else
            If Form1.RadioButton42.Checked Then
                Form1.DevMemImgWorking(118) = Form1.TrackBar9.Value
                Form1.DevMemImgWorking(119) = Form1.TrackBar9.Value
            Else
                If Form1.RadioButton43.Checked Then
                    Form1.DevMemImgWorking(116) = Form1.TrackBar9.Value
                    Form1.DevMemImgWorking(117) = Form1.TrackBar9.Value
                End If
            End If
        End If
        Convert_Double_To_Array(CDbl_Chk(Form1.TextBox12.Text), 122)
        Convert_Double_To_Array(CDbl_Chk(Form1.TextBox11.Text), 126)
        TransferFormToDevMemImgWorkingAlarm(1)
        Form1.DevMemImgWorking(155) = Form1.TrackBar9.Value
        ' Linearisation points are stored as typed; the slopes and intercepts are computed from
        ' them below.
        For ix = 0 To 19
            Convert_Double_To_Array(CDbl_Chk(Get_Lin_In_Ref(ix).Text), 184 + 4 * ix)
        Next ix
        For ix = 0 To 19
            Convert_Double_To_Array(CDbl_Chk(Get_Lin_Out_Ref(ix).Text), 264 + 4 * ix)
        Next ix
        ' Segment 0 is fixed at slope 1 and intercept 0.
        Convert_Double_To_Array(1, 344)
        Convert_Double_To_Array(0, 424)
        ' For each segment, slope = change in output / change in input between points ix-1 and ix,
        ' stored at 344+4*ix, and intercept = previous output minus slope times previous input,
        ' stored at 424+4*ix. Example: points (0, 0) and (10, 100) give slope 10 and intercept 0
        ' for segment 1. All 19 segments are computed, including those past the active point
        ' count.
        For ix = 1 To 19
            temp_Value = CDbl_Chk(Get_Lin_In_Ref(ix).Text) - CDbl_Chk(Get_Lin_In_Ref(ix - 1).Text)
            ' A zero input difference gives slope 0, so the intercept becomes the previous output
            ' and no division by zero happens.
            If (temp_Value) Then
                temp_Value = (CDbl_Chk(Get_Lin_Out_Ref(ix).Text) - CDbl_Chk(Get_Lin_Out_Ref(ix - 1).Text)) / (CDbl_Chk(Get_Lin_In_Ref(ix).Text) - CDbl_Chk(Get_Lin_In_Ref(ix - 1).Text))
            Else
                temp_Value = 0
            End If
            Convert_Double_To_Array(temp_Value, 344 + 4 * ix)
            temp_Value = CDbl_Chk(Get_Lin_Out_Ref(ix - 1).Text) - (temp_Value * CDbl_Chk(Get_Lin_In_Ref(ix - 1).Text))
            Convert_Double_To_Array(temp_Value, 424 + 4 * ix)
        Next ix
        ' Stores the point count minus one, so Track_Scale_NoDataPnts = 2 stores 1.
        Form1.DevMemImgWorking(504) = Form1.Track_Scale_NoDataPnts.Value - 1
    End Sub

    ''' <summary>
    ''' Alarm n's controls (0 or 1): the four set-point buttons for flag values 3, 2, 1 and 0, the
    ''' two relay buttons for flag bit 2 set and clear, the high and low limits, the percentage track
    ''' bar, then for alarm 0 only the dynamic set-point box and its four set points.
    ''' </summary>
    Private Function AlarmControls(ByVal n As Integer) As Object()
        If n = 0 Then
            Return New Object() {Form1.RadioButton27, Form1.RadioButton31, Form1.RadioButton32, Form1.RadioButton33, Form1.RadioButton11, Form1.RadioButton12, Form1.TextBox6, Form1.TextBox5, Form1.TrackBar2, Form1.CheckBox11, Form1.TextBox15, Form1.TextBox16, Form1.TextBox17, Form1.TextBox18}
        End If
        Return New Object() {Form1.RadioButton34, Form1.RadioButton35, Form1.RadioButton36, Form1.RadioButton37, Form1.RadioButton9, Form1.RadioButton10, Form1.TextBox8, Form1.TextBox7, Form1.TrackBar3, Nothing}
    End Function

    ''' <summary>
    ''' The alarm part of TransferDevMemImgWorkingToForm for alarm n: its flags are in byte 3 + 2 * n
    ''' and its values lie 48 * n bytes after alarm 0's (set points 82 to 94, limits 98 and 102,
    ''' percentage 106).
    ''' </summary>
    Public Sub TransferDevMemImgWorkingToFormAlarm(ByVal n As Integer)
        Dim C() As Object = AlarmControls(n)
        Dim F As Integer = 3 + 2 * n
        Dim B As Integer = 48 * n
        ' Flag bits 1 and 0 pick the button that chooses how the set points are derived: 3 gives
        ' the first, 2 the second, 1 the third, 0 the fourth.
        If (Form1.DevMemImgWorking(F) And &H2) <> 0 Then
            If (Form1.DevMemImgWorking(F) And &H1) <> 0 Then
                C(0).Checked = True
            Else
                C(1).Checked = True
            End If
        Else
            If (Form1.DevMemImgWorking(F) And &H1) <> 0 Then
                C(2).Checked = True
            Else
                C(3).Checked = True
            End If
        End If
        If (Form1.DevMemImgWorking(F) And &H4) <> 0 Then
            C(4).Checked = True
        Else
            C(5).Checked = True
        End If
        If C(9) IsNot Nothing Then
            C(9).Checked = (Form1.DevMemImgWorking(F) And &H8) <> 0
            C(10).Text = Convert_Array_To_Double(82 + B)
            C(11).Text = Convert_Array_To_Double(86 + B)
            C(12).Text = Convert_Array_To_Double(90 + B)
            C(13).Text = Convert_Array_To_Double(94 + B)
        End If
        C(6).Text = Convert_Array_To_Double(98 + B)
        C(7).Text = Convert_Array_To_Double(102 + B)
        If Form1.DevMemImgWorking(106 + B) > C(8).Maximum Then Form1.DevMemImgWorking(106 + B) = C(8).Maximum
        If Form1.DevMemImgWorking(106 + B) < C(8).Minimum Then Form1.DevMemImgWorking(106 + B) = C(8).Minimum
        C(8).Value = Form1.DevMemImgWorking(106 + B)
        UpdateScrollBarValues()
    End Sub

    ''' <summary>
    ''' The alarm part of TransferFormToDevMemImgWorking for alarm n, in the layout that
    ''' TransferDevMemImgWorkingToFormAlarm reads.
    ''' </summary>
    Public Sub TransferFormToDevMemImgWorkingAlarm(ByVal n As Integer)
        Dim ix As Int16
        Dim Temp_Str_lt As String
        Dim C() As Object = AlarmControls(n)
        Dim F As Integer = 3 + 2 * n
        Dim B As Integer = 48 * n

        Form1.DevMemImgWorking(F) = Form1.DevMemImgWorking(F) And &HF0
        If C(0).Checked Then
            Form1.DevMemImgWorking(F) = Form1.DevMemImgWorking(F) Or &H3
        Else
            If C(1).Checked Then
                Form1.DevMemImgWorking(F) = Form1.DevMemImgWorking(F) Or &H2
            Else
                If C(2).Checked Then
                    Form1.DevMemImgWorking(F) = Form1.DevMemImgWorking(F) Or &H1
                End If
            End If
        End If
        If C(4).Checked Then
            Form1.DevMemImgWorking(F) = Form1.DevMemImgWorking(F) Or &H4
        End If
        If C(9) IsNot Nothing AndAlso C(9).Checked Then
            Form1.DevMemImgWorking(F) = Form1.DevMemImgWorking(F) Or &H8
        End If
        Form1.DevMemImgWorking(106 + B) = C(8).Value
        ' With flag bit 3 set (CheckBox11, alarm 0 only) the four set points come straight from
        ' TextBox15 to 18; otherwise they are derived from the two limits.
        If (Form1.DevMemImgWorking(F) And &H8) <> 0 Then ' Dynamic set points
            ' Three passes of neighbour swaps sort the four texts into descending order when bit 1
            ' of the flags is set, so 10, 40, 20, 30 becomes 40, 30, 20, 10; with bit 1 clear only
            ' the first two are ordered.
            For ix = 1 To 3
                If CDbl_Chk(C(10).Text) < CDbl_Chk(C(11).Text) Then
                    Temp_Str_lt = C(10).Text : C(10).Text = C(11).Text : C(11).Text = Temp_Str_lt
                End If
                If (Form1.DevMemImgWorking(F) And &H2) <> 0 Then
                    If CDbl_Chk(C(11).Text) < CDbl_Chk(C(12).Text) Then
                        Temp_Str_lt = C(11).Text : C(11).Text = C(12).Text : C(12).Text = Temp_Str_lt
                    End If
                    If CDbl_Chk(C(12).Text) < CDbl_Chk(C(13).Text) Then
                        Temp_Str_lt = C(12).Text : C(12).Text = C(13).Text : C(13).Text = Temp_Str_lt
                    End If
                End If
            Next ix
            Convert_Double_To_Array(CDbl_Chk(C(10).Text), 82 + B)
            Convert_Double_To_Array(CDbl_Chk(C(11).Text), 86 + B)
            Convert_Double_To_Array(CDbl_Chk(C(12).Text), 90 + B)
            Convert_Double_To_Array(CDbl_Chk(C(13).Text), 94 + B)
        Else
            ' With bit 1 of the flags set, the high limit is made the larger one before storing.
            If (Form1.DevMemImgWorking(F) And &H2) <> 0 Then
                If CDbl_Chk(C(7).Text) > CDbl_Chk(C(6).Text) Then
                    Temp_Str_lt = C(7).Text : C(7).Text = C(6).Text : C(6).Text = Temp_Str_lt
                End If
            End If
            Convert_Double_To_Array(CDbl_Chk(C(6).Text), 98 + B)
            Convert_Double_To_Array(CDbl_Chk(C(7).Text), 102 + B)
            ' Each button fills the four set points from the limits, with byte 106 + B as a
            ' percentage. Example for the last button with the defaults: limits 75 and 25 and a
            ' percentage of 1 give 75, 75 * 0.99 = 74.25, 25 and 25, the values GoLoadDefaults
            ' writes.
            If C(0).Checked Then
                Convert_Double_To_Array(CDbl_Chk(C(6).Text), 82 + B)
                Convert_Double_To_Array((CDbl_Chk(C(6).Text) * (1 - Form1.DevMemImgWorking(106 + B) / 100)), 86 + B)
                Convert_Double_To_Array((CDbl_Chk(C(7).Text) * (1 + Form1.DevMemImgWorking(106 + B) / 100)), 90 + B)
                Convert_Double_To_Array(CDbl_Chk(C(7).Text), 94 + B)
            Else
                If C(1).Checked Then
                    Convert_Double_To_Array((CDbl_Chk(C(6).Text) * (1 + Form1.DevMemImgWorking(106 + B) / 100)), 82 + B)
                    Convert_Double_To_Array(CDbl_Chk(C(6).Text), 86 + B)
                    Convert_Double_To_Array(CDbl_Chk(C(7).Text), 90 + B)
                    Convert_Double_To_Array((CDbl_Chk(C(7).Text) * (1 - Form1.DevMemImgWorking(106 + B) / 100)), 94 + B)
                Else
                    If C(2).Checked Then
                        Convert_Double_To_Array((CDbl_Chk(C(6).Text) * (1 + Form1.DevMemImgWorking(106 + B) / 100)), 82 + B)
                        Convert_Double_To_Array(CDbl_Chk(C(6).Text), 86 + B)
                        Convert_Double_To_Array(CDbl_Chk(C(7).Text), 90 + B)
                        Convert_Double_To_Array(CDbl_Chk(C(7).Text), 94 + B)
                    Else
                        Convert_Double_To_Array(CDbl_Chk(C(6).Text), 82 + B)
                        Convert_Double_To_Array((CDbl_Chk(C(6).Text) * (1 - Form1.DevMemImgWorking(106 + B) / 100)), 86 + B)
                        Convert_Double_To_Array(CDbl_Chk(C(7).Text), 90 + B)
                        Convert_Double_To_Array(CDbl_Chk(C(7).Text), 94 + B)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes the 4-byte float at Location: byte Location+3 holds the sign in bit 7 and the upper
    ''' seven exponent bits, bit 7 of Location+2 the lowest exponent bit, and the remaining 23 bits
    ''' the fraction, giving sign * 2^(exponent - 127) * (1 + fraction / 2^23). Example: bytes 0, 0,
    ''' 200, 66 give exponent 66 * 2 + 1 = 133 and fraction 72 * 65536 / 8388608 = 0.5625, so 2^6 *
    ''' 1.5625 = 100.
    ''' </summary>
    Public Function Convert_Array_To_Double(ByVal Location As Integer) As Double  ' Converts 4 byte floating point to a double.
        Dim Tmp_temp As Double
        Dim Temp_sig As Double
        Dim temp_exp As Double
        Dim Byte3, Byte2, Byte1, Byte0 As Byte
        Byte3 = Form1.DevMemImgWorking(Location + 3)
        Byte2 = Form1.DevMemImgWorking(Location + 2)
        Byte1 = Form1.DevMemImgWorking(Location + 1)
        Byte0 = Form1.DevMemImgWorking(Location)
        ' Four zero bytes mean 0, which is what Convert_Double_To_Array writes for 0; without this
        ' check they would decode as 2^-127.
        If (Byte3 = 0) And (Byte2 = 0) And (Byte1 = 0) And (Byte0 = 0) Then
            Convert_Array_To_Double = 0
            Exit Function
        End If
        ' Extract Exponent and sign
        If (Byte3 And &H80) <> 0 Then
            Temp_sig = -1
        Else
            Temp_sig = 1
        End If
        temp_exp = ((Byte3 And &H7F) * 2)
        If (Byte2 And &H80) <> 0 Then temp_exp += 1
        ' An exponent field of 127 gives a scale of 1; 126 halves it and 128 doubles it.
        temp_exp = 2 ^ (temp_exp - 127)
        ' Extract Mantissa
        Tmp_temp = ((Byte2 And &H7F) * 65536) + (Byte1 * 256) + Byte0
        Tmp_temp = Tmp_temp / 8388608
        Tmp_temp = Tmp_temp + 1
        Convert_Array_To_Double = Temp_sig * temp_exp * Tmp_temp
    End Function

    ''' <summary>
    ''' Encodes Value into the same 4-byte layout, lowest byte first at Location. The value is
    ''' halved or doubled until it lies in [1, 2), moving the exponent from 127, and the fraction is
    ''' taken as 7, 8 and 8 bits by truncation, so a value such as 0.1 loses its lowest bits instead
    ''' of being rounded. Example: 1 gives exponent 127 and fraction 0, stored as 0, 0, 128, 63; -1
    ''' stores 0, 0, 128, 191.
    ''' </summary>
    Public Sub Convert_Double_To_Array(ByVal Value As Double, ByVal Location As Integer) ' Converts a double into a 4 byte floating point Format
        Dim Exp_temp, Mid_temp, Int_mid_temp, low_temp As Byte
        Dim Sig_temp As Byte
        Exp_temp = 0 : Mid_temp = 0 : Int_mid_temp = 0 : low_temp = 0 : Sig_temp = 0
        ' A Double used as a condition is True when non-zero, so 0 skips the encoding and all four
        ' bytes are written as 0.
        If Value Then
            If Value < 0 Then
                Value = -Value : Sig_temp = 1
            End If
            Exp_temp = 127
            ' The loops stop at exponent 255 or 0, the limits of the Byte; a value still below 1
            ' at exponent 0 leaves a negative fraction, which the clamp below sets to 0.
            While Value >= 2 And Exp_temp < 255
                Exp_temp = Exp_temp + 1 : Value = Value / 2
            End While
            While Value < 1 And Exp_temp > 0
                Exp_temp = Exp_temp - 1 : Value = Value * 2
            End While
            Value = Value - 1
            If Value < 0 Then Value = 0
            Value = Value * 128
            ' The fraction is split into its 7 high bits and then two groups of 8, each taken as
            ' the integer part after multiplying the remainder.
            Mid_temp = Int(Value)
            Value = Value - Mid_temp
            Value = Value * 256
            Int_mid_temp = Int(Value)
            Value = Value - Int_mid_temp
            Value = Value * 256
            low_temp = Int(Value)
            ' The exponent's lowest bit goes into bit 7 of the middle byte and its other seven
            ' bits, with the sign in bit 7, into the top byte.
            If (Exp_temp And &H1) <> 0 Then Mid_temp = Mid_temp + 128
            Exp_temp = Int(Exp_temp / 2)
            If Sig_temp = 1 Then
                Exp_temp = Exp_temp + 128
            End If
        End If
        Form1.DevMemImgWorking(Location) = low_temp
        Form1.DevMemImgWorking(Location + 1) = Int_mid_temp
        Form1.DevMemImgWorking(Location + 2) = Mid_temp
        Form1.DevMemImgWorking(Location + 3) = Exp_temp
    End Sub

    ''' <summary>
    ''' Writes a default configuration to every address from 0 to 511 of Form1.DevMemImgWorking and
    ''' makes Panel_Scale_Lin_Graph visible; the other controls are left as they are.
    ''' </summary>
    Public Sub GoLoadDefaults()
        Dim ix As Integer

        ' Bytes 0 to 7 use the bit and index layout that TransferDevMemImgWorkingToForm decodes;
        ' bytes 8 to 15 are neither read nor written by the form transfers.
        Form1.DevMemImgWorking(0) = &HD
        Form1.DevMemImgWorking(1) = 0
        Form1.DevMemImgWorking(2) = &H21
        Form1.DevMemImgWorking(3) = 0
        Form1.DevMemImgWorking(4) = 33
        Form1.DevMemImgWorking(5) = 0
        Form1.DevMemImgWorking(6) = 0
        Form1.DevMemImgWorking(7) = 3
        For ix = 8 To 15
            Form1.DevMemImgWorking(ix) = 0
        Next ix
        Form1.DevMemImgWorking(16) = 67   ' Unit text
        Form1.DevMemImgWorking(17) = 32
        Form1.DevMemImgWorking(18) = 32
        Form1.DevMemImgWorking(19) = 32
        Form1.DevMemImgWorking(20) = 0
        Form1.DevMemImgWorking(21) = 0
        Form1.DevMemImgWorking(22) = 0
        Form1.DevMemImgWorking(23) = 0
        Form1.DevMemImgWorking(24) = 191
        Form1.DevMemImgWorking(25) = 191
        Form1.DevMemImgWorking(26) = 100 ' Custom operating Range
        Form1.DevMemImgWorking(27) = 0
        Form1.DevMemImgWorking(28) = 0
        Form1.DevMemImgWorking(29) = 0
        Form1.DevMemImgWorking(30) = 32
        Form1.DevMemImgWorking(31) = 49
        Form1.DevMemImgWorking(32) = 48
        Form1.DevMemImgWorking(33) = 48
        Form1.DevMemImgWorking(34) = 32
        Form1.DevMemImgWorking(35) = 55
        Form1.DevMemImgWorking(36) = 53
        Form1.DevMemImgWorking(37) = 32
        Form1.DevMemImgWorking(38) = 53
        Form1.DevMemImgWorking(39) = 48
        Form1.DevMemImgWorking(40) = 32
        Form1.DevMemImgWorking(41) = 50
        Form1.DevMemImgWorking(42) = 53
        Form1.DevMemImgWorking(43) = 48
        Form1.DevMemImgWorking(44) = 32
        Form1.DevMemImgWorking(45) = 32
        ' Floats 1 and 0 at 46 and 50, the same constants TransferFormToDevMemImgWorking writes
        ' there.
        Convert_Double_To_Array(1, 46)
        Convert_Double_To_Array(0, 50)
        Form1.DevMemImgWorking(54) = 191
        Form1.DevMemImgWorking(55) = 1
        Form1.DevMemImgWorking(56) = 3
        Form1.DevMemImgWorking(57) = 3
        ' Byte 58 = 31 and byte 59 = 5 keep the relation 2^5 - 1 = 31 used when the form is
        ' packed.
        Form1.DevMemImgWorking(58) = 31
        Form1.DevMemImgWorking(59) = 5
        Convert_Double_To_Array(0, 60)
        Form1.DevMemImgWorking(64) = 83 ' Create the first readout.
        Form1.DevMemImgWorking(65) = 80
        Form1.DevMemImgWorking(66) = 32
        Form1.DevMemImgWorking(67) = 49
        Form1.DevMemImgWorking(68) = 191
        Form1.DevMemImgWorking(69) = 191
        Form1.DevMemImgWorking(70) = 0
        Form1.DevMemImgWorking(71) = 0
        Form1.DevMemImgWorking(72) = 0
        Form1.DevMemImgWorking(73) = 0
        Convert_Double_To_Array(0, 74)
        Convert_Double_To_Array(100, 78)
        ' Set the static setpoints.
        ' Normal condition Low set point < Low Release Spoint < 
        ' High Relay Release setpoint < High Relay Set Set point
        Convert_Double_To_Array(75, 82)
        ' 74.25 is 75 lowered by the 1 percent stored in byte 106, the value the packing code
        ' derives from these limits.
        Convert_Double_To_Array(74.25, 86)
        Convert_Double_To_Array(25, 90)
        Convert_Double_To_Array(25, 94)
        ' Set High and Low Limit Setpoints.
        Convert_Double_To_Array(75, 98)
        Convert_Double_To_Array(25, 102)
        Form1.DevMemImgWorking(106) = 1
        Form1.DevMemImgWorking(107) = 191
        For ix = 108 To 111
            Form1.DevMemImgWorking(ix) = 0
        Next ix
        Form1.DevMemImgWorking(112) = 83 ' Create the second readout.
        Form1.DevMemImgWorking(113) = 80
        Form1.DevMemImgWorking(114) = 32
        Form1.DevMemImgWorking(115) = 50
        Form1.DevMemImgWorking(116) = 191
        Form1.DevMemImgWorking(117) = 191
        Form1.DevMemImgWorking(118) = 0
        Form1.DevMemImgWorking(119) = 0
        Form1.DevMemImgWorking(120) = 0
        Form1.DevMemImgWorking(121) = 0
        Convert_Double_To_Array(0, 122)
        Convert_Double_To_Array(100, 126)
        Convert_Double_To_Array(75, 130)
        Convert_Double_To_Array(74.25, 134)
        Convert_Double_To_Array(25, 138)
        Convert_Double_To_Array(25, 142)
        Convert_Double_To_Array(75, 146)
        Convert_Double_To_Array(25, 150)
        Form1.DevMemImgWorking(154) = 1
        Form1.DevMemImgWorking(155) = 191
        ' Fill the reserved memory locations with 0.
        For ix = 156 To 175
            Form1.DevMemImgWorking(ix) = 0
        Next ix
        ' Bytes 176 to 183 hold floats 0 and 10; the form transfers in this module neither read
        ' nor write them, so they keep these values through a pack and unpack.
        Convert_Double_To_Array(0, 176)
        Convert_Double_To_Array(10, 180)
        ' Create a linearization table that is transparent.
        Convert_Double_To_Array(0, 184)
        ' Point 0 maps 0 to 0 and point 1 maps 10 to 100, with segment 1's slope 10 and intercept
        ' 0 matching what TransferFormToDevMemImgWorking computes from those points.
        Convert_Double_To_Array(0, 264)
        Convert_Double_To_Array(1, 344)
        Convert_Double_To_Array(0, 424)
        Convert_Double_To_Array(10, 188)
        Convert_Double_To_Array(100, 268)
        Convert_Double_To_Array(10, 348)
        Convert_Double_To_Array(0, 428)
        ' Fill all other points with default values
        For ix = 2 To 19
            ' Points 2 to 19 get input and output equal to their index, slope 1 and intercept 0;
            ' with byte 504 = 1 only points 0 and 1 are active.
            Convert_Double_To_Array(ix, 184 + ix * 4)
            Convert_Double_To_Array(ix, 264 + ix * 4)
            Convert_Double_To_Array(1, 344 + ix * 4)
            Convert_Double_To_Array(0, 424 + ix * 4)
        Next ix
        Form1.DevMemImgWorking(504) = 1
        Form1.DevMemImgWorking(505) = 0
        ' These locations are reserved. 
        For ix = 506 To 511
            Form1.DevMemImgWorking(ix) = 0
        Next ix
        Form1.Panel_Scale_Lin_Graph.Visible = True
    End Sub

    ''' <summary>
    ''' Compares the working and stored images byte by byte, returning False at the first difference
    ''' and True only when all 512 bytes match.
    ''' </summary>
    Public Function IsWorkingSameAsStored() As Boolean
        Dim ib As Int16
        For ib = 0 To 511
            If Form1.DevMemImgWorking(ib) <> Form1.DevMemImgStored(ib) Then Return False
        Next ib
        Return True
    End Function

    ''' <summary>
    ''' This routine and CopyStoredToWorking move all 512 bytes in opposite directions; with
    ''' IsWorkingSameAsStored they let the form tell whether the working image differs from the last
    ''' copy.
    ''' </summary>
    Public Sub CopyWorkingToStored()
        Dim ib As Int16
        For ib = 0 To 511
            Form1.DevMemImgStored(ib) = Form1.DevMemImgWorking(ib)
        Next ib
    End Sub

    Public Sub CopyStoredToWorking()
        Dim ib As Int16
        For ib = 0 To 511
            Form1.DevMemImgWorking(ib) = Form1.DevMemImgStored(ib)
        Next ib
    End Sub

    Public Sub UpdateScrollBarValues() ' Update the values on each of the scroll bars.
        ' TrackBar1, 8 and 9 are shown as a percentage of 255, so 191 / 2.55 = 74.9 is shown as
        ' 75%.
        Form1.TrackBar1Label.Text = Format(Form1.TrackBar1.Value / 2.55, "##0") & "%"
        Form1.TrackBar2Label.Text = Format(Form1.TrackBar2.Value, "") & "%"
        Form1.TrackBar3Label.Text = Format(Form1.TrackBar3.Value, "") & "%"
        ' These times use 0.086 seconds per step counted from 1: position 3 gives 4 * 0.086 =
        ' 0.344, shown as 0.34 Sec.
        Form1.TrackBar4Label.Text = FormatTime((Form1.TrackBar4.Value + 1) * 0.086)
        Form1.TrackBar5Label.Text = FormatTime((Form1.TrackBar5.Value + 1) * 0.086)
        Form1.TrackBar6Label.Text = FormatTime((Form1.TrackBar6.Value + 1) * 0.086)
        ' TrackBar7 shows (2^value - 1) * 2 seconds, tying it to byte 58: value 5 gives 31 * 2 =
        ' 62 seconds, shown as 1.0 Min.
        Form1.TrackBar7Label.Text = FormatTime(((2 ^ (Form1.TrackBar7.Value) - 1) * 2))
        Form1.TrackBar8Label.Text = Format(Form1.TrackBar8.Value / 2.55, "##0") & "%"
        Form1.TrackBar9Label.Text = Format(Form1.TrackBar9.Value / 2.55, "##0") & "%"
    End Sub

    ''' <summary>
    ''' Rows 0 and 1 always stay visible; row ix from 2 to 19 is shown only while ix is below
    ''' Track_Scale_NoDataPnts' value, so a value of 5 shows rows 0 to 4.
    ''' </summary>
    Public Sub ShowLinearPointsInUse() ' Show the linearization points in use.
        Dim ix, MaxValues As Int16
        MaxValues = Form1.Track_Scale_NoDataPnts.Value
        For ix = 2 To 19
            If ix >= MaxValues Then
                Get_Lin_Lab_Ref(ix).Visible = False
                Get_Lin_In_Ref(ix).Visible = False
                Get_Lin_Out_Ref(ix).Visible = False
            Else
                Get_Lin_Lab_Ref(ix).Visible = True
                Get_Lin_In_Ref(ix).Visible = True
                Get_Lin_Out_Ref(ix).Visible = True
            End If
        Next ix
        ValidateAndShowLinear()
    End Sub

    ''' <summary>
    ''' Each active input point must be strictly greater than the one before it; failing boxes turn
    ''' light pink, passing ones take row 0's colour, and Label74 and Label42 are shown while any
    ''' point fails. Panel_Scale_Lin_Graph is then invalidated so it repaints.
    ''' </summary>
    Public Sub ValidateAndShowLinear()
        Dim ix, MaxValues As Int16
        Dim Linear_Valid As Boolean
        Dim Max_In, Min_In, Max_Out, Min_Out As Double

        MaxValues = Form1.Track_Scale_NoDataPnts.Value
        Form1.Track_Scale_NoDataPnts.Enabled = True
        Linear_Valid = True
        For ix = 1 To MaxValues - 1
            If CDbl_Chk(Get_Lin_In_Ref(ix - 1).text) >= CDbl_Chk(Get_Lin_In_Ref(ix).text) Then
                ' Equal neighbours fail too: inputs 0, 10, 10 mark the third box.
                Get_Lin_In_Ref(ix).BackColor = Color.LightPink
                Linear_Valid = False
            Else
                Get_Lin_In_Ref(ix).BackColor = Get_Lin_In_Ref(0).BackColor
            End If
        Next ix
        If Linear_Valid Then
            Form1.Label74.Visible = False
            Form1.Label42.Visible = False

        Else
            Form1.Label74.Visible = True
            Form1.Label42.Visible = True
        End If

        If Linear_Valid Then
            Max_In = CDbl_Chk(Get_Lin_In_Ref(0).text) : Min_In = Max_In
            Max_Out = CDbl_Chk(Get_Lin_Out_Ref(0).text) : Min_Out = Max_Out
            For ix = 1 To MaxValues - 1
                If CDbl_Chk(Get_Lin_In_Ref(ix).text) > Max_In Then Max_In = CDbl_Chk(Get_Lin_In_Ref(ix).text)
                If CDbl_Chk(Get_Lin_In_Ref(ix).text) < Min_In Then Min_In = CDbl_Chk(Get_Lin_In_Ref(ix).text)
                If CDbl_Chk(Get_Lin_Out_Ref(ix).text) > Max_Out Then Max_Out = CDbl_Chk(Get_Lin_Out_Ref(ix).text)
                If CDbl_Chk(Get_Lin_Out_Ref(ix).text) < Min_Out Then Min_Out = CDbl_Chk(Get_Lin_Out_Ref(ix).text)
            Next ix
        End If
        Form1.Panel_Scale_Lin_Graph.Invalidate()
    End Sub

    ''' <summary>
    ''' Formats seconds in coarser steps as the time grows, truncating instead of rounding: 0.344
    ''' gives 0.34 Sec, 5.59 gives 5.5 Sec, 45.7 gives 45 Sec, and from 60 upward minutes in tenths,
    ''' 62 giving Int(62 / 6) / 10 = 1.0 Min.
    ''' </summary>
    Private Function FormatTime(ByVal Tm As Double) As String
        If Tm < 1 Then
            Return Format(Int(Tm * 100) / 100, "0.00") & " Sec"
        ElseIf Tm < 10 Then
            Return Format(Int(Tm * 10) / 10, "#0.0") & " Sec"
        ElseIf Tm < 60 Then
            Return Format(Int(Tm), "#0") & " Sec"
        Else
            Return Format((Int(Tm / 6)) / 10, "#0.0") & " Min"
        End If
    End Function

    ''' <summary>
    ''' Builds a 16-character bargraph label from five positions: the maximum in a 4-character field
    ''' that must start with 1 or blank and end in 0, the points at three quarters, half and one
    ''' quarter of the range in 3-character fields, and the minimum left-justified in a field ending
    ''' in 0. It does this for the range as given and for the range divided by ten, counts the
    ''' fields that could be filled, and returns the divided set with an "X" prefix only when
    ''' strictly more of its fields fit; otherwise the original set with a leading space.
    ''' </summary>
    Public Function FindBestBarText(ByVal DispMax As Double, ByVal DispMin As Double) As String
        Dim TLAB As String
        Dim BLAB As String
        Dim Mid_lab, Bot_lab As String
        Dim Top_Count, Bot_count As Int16
        Dim Mid_val As Double

        Top_Count = 0
        Bot_count = 0
        ' A field that cannot show its value comes back as spaces, and the counts skip such blank
        ' fields.
        Mid_lab = FormatDisplayText(DispMax, "1XX0", "R")
        Bot_lab = FormatDisplayText(DispMax / 10, "1XX0", "R")
        If Mid_lab <> "    " Then Top_Count += 1
        If Bot_lab <> "    " Then Bot_count += 1
        TLAB = Mid_lab
        BLAB = Bot_lab

        ' Try second display format
        Mid_val = (DispMax - DispMin) / 4 * 3 + DispMin
        ' For the range 100 to 0 the quarter points 75, 50 and 25 become " 75", " 50" and " 25";
        ' divided by ten, 7.5 becomes "7-5" because FormatDisplayText replaces the decimal point.
        Mid_lab = FormatDisplayText(Mid_val, "XXX", "R")
        Bot_lab = FormatDisplayText(Mid_val / 10, "XXX", "R")
        If Mid_lab <> "   " Then Top_Count += 1
        If Bot_lab <> "   " Then Bot_count += 1
        TLAB = TLAB & Mid_lab
        BLAB = BLAB & Bot_lab
        ' Try third Format
        Mid_val = (DispMax - DispMin) / 2 + DispMin
        Mid_lab = FormatDisplayText(Mid_val, "XXX", "R")
        Bot_lab = FormatDisplayText(Mid_val / 10, "XXX", "R")
        If Mid_lab <> "   " Then Top_Count += 1
        If Bot_lab <> "   " Then Bot_count += 1
        TLAB = TLAB & Mid_lab
        BLAB = BLAB & Bot_lab
        ' Try 4th display format
        Mid_val = (DispMax - DispMin) / 4 + DispMin
        Mid_lab = FormatDisplayText(Mid_val, "XXX", "R")
        Bot_lab = FormatDisplayText(Mid_val / 10, "XXX", "R")
        If Mid_lab <> "   " Then Top_Count += 1
        If Bot_lab <> "   " Then Bot_count += 1
        TLAB = TLAB & Mid_lab
        BLAB = BLAB & Bot_lab
        ' Try Fifth Format
        Mid_lab = FormatDisplayText(DispMin, "XX0", "L")
        Bot_lab = FormatDisplayText(DispMin / 10, "XX0", "L")
        If Mid_lab <> "   " Then Top_Count += 1
        If Bot_lab <> "   " Then Bot_count += 1
        TLAB = TLAB & Mid_lab
        BLAB = BLAB & Bot_lab
        ' Pick the number set with the most values.
        If Bot_count > Top_Count Then
            ' Ties go to the undivided labels.
            Return "X" & BLAB
        Else
            Return " " & TLAB
        End If

    End Function

    ''' <summary>
    ''' Formats DTV into a field of Len(Fmt) characters, right-justified for "R" and left-justified
    ''' otherwise. A leading 1 in Fmt means the first character must be 1 or blank and a trailing 0
    ''' means the last must be 0 (or blank when left-justified); the text may move one place to meet
    ''' these, and if it still cannot, or is longer than the field, the result is all spaces.
    ''' Decimal points and commas become "-".
    ''' </summary>
    Public Function FormatDisplayText(ByVal DTV As Double, ByVal Fmt As String, ByVal Just As String) As String
        Dim temp_str As String
        Dim ix As Int16
        Dim temp_val_str As String = Space(Len(Fmt))
        temp_str = Format(DTV, "")
        ' Example: 1234.5 formats as six characters, too long for "1XX0", so the field comes back
        ' blank.
        If Len(temp_str) > Len(Fmt) Then
            Return temp_val_str
        End If
        If Just = "R" Then
            temp_str = Right(temp_val_str & temp_str, Len(Fmt))
            ' Right-justified examples with "1XX0": 25 becomes "  25", which ends in 5, so it
            ' shifts left to " 25 " and is accepted because its first character is blank. 350
            ' gives " 350" and fits as is. 355 gives " 355", shifts to "355 ", and then starts
            ' with 3, so spaces are returned.
            If Right(Fmt, 1) = "0" And Right(temp_str, 1) <> "0" Then
                If Left(temp_str, 1) = " " Then
                    temp_str = Right(temp_str, Len(temp_str) - 1) & " "
                    If Left(Fmt, 1) = "1" And Left(temp_str, 1) <> "1" And Left(temp_str, 1) <> " " Then
                        Return temp_val_str
                    End If
                Else
                    Return temp_val_str
                End If
            End If
            If Left(Fmt, 1) = "1" And Left(temp_str, 1) <> "1" And Left(temp_str, 1) <> " " Then
                If Right(temp_str, 1) = " " Then
                    temp_str = " " & Left(temp_str, Len(temp_str) - 1)
                    If Right(Fmt, 1) = "0" And Right(temp_str, 1) <> "0" Then Return temp_val_str
                Else
                    Return temp_val_str
                End If
            End If
        Else
            ' Left-justified examples with "XX0": 0 becomes "0  " and 5 becomes "5  "; both end in
            ' a blank, which is allowed, so both are accepted.
            temp_str = Left(temp_str & temp_val_str, Len(Fmt))
            If Left(Fmt, 1) = "1" And Left(temp_str, 1) <> "1" Then
                If Right(temp_str, 1) = " " Then
                    temp_str = " " & Left(temp_str, Len(temp_str) - 1)
                    If Right(Fmt, 1) = "0" And Right(temp_str, 1) <> "0" And Right(temp_str, 1) <> " " Then Return temp_val_str
                Else
                    Return temp_val_str
                End If
            End If
            If Right(Fmt, 1) = "0" And Right(temp_str, 1) <> "0" And Right(temp_str, 1) <> " " Then
                If Left(temp_str, 1) = " " Then
                    temp_str = Right(temp_str, Len(temp_str) - 1) & " "
                    If Left(Fmt, 1) = "1" And Left(temp_str, 1) <> "1" Then Return temp_val_str
                Else
                    Return temp_val_str
                End If
            End If
        End If
        For ix = 1 To Len(temp_str)
            ' Runs after justification, so "-" stands where the decimal separator was; 2.5 in a
            ' 3-character field becomes "2-5".
            If Mid(temp_str, ix, 1) = "." Or Mid(temp_str, ix, 1) = "," Then Mid(temp_str, ix, 1) = "-"
        Next ix
        Return temp_str
    End Function

    Public Function ReturnDefaultText() As String
        Return "V  %"
    End Function

    ''' <summary>
    ''' Converts text with CDbl, which follows the current culture's number format, and returns 0
    ''' for an empty string, Nothing or any text CDbl rejects, so callers never see a conversion
    ''' exception.
    ''' </summary>
    Public Function CDbl_Chk(ByVal S As String) As Double
        If S = "" Then S = "0"
        Try
            Return CDbl(S)
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Module
