''' <summary>
''' Joins Functions to the main window of the program part that references this library: Form1
''' is the running window, reached late-bound, and the Get_Lin_*_Ref delegates are the window's
''' own row look-ups, so this library needs no reference back to it.
''' </summary>
Module FormLink
    Friend ReadOnly Property Form1 As Object
        Get
            Return FrmMy
        End Get
    End Property
    Friend Get_Lin_Lab_Ref, Get_Lin_In_Ref, Get_Lin_Out_Ref As Func(Of Byte, Object)
End Module
