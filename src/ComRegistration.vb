Imports Microsoft.Win32

''' <summary>
''' The registry keys that COM needs for a Windows Forms control, beyond those that regasm writes.
''' </summary>
Friend Module ComRegistration

    Private Function ControlKey(ByVal t As Type) As String
        Return "CLSID\{" & t.GUID.ToString() & "}\Control"
    End Function

    ''' <summary>
    ''' Creates HKEY_CLASSES_ROOT\CLSID\{the type's GUID}\Control.
    ''' </summary>
    Public Sub RegisterControl(ByVal t As Type)
        Registry.ClassesRoot.CreateSubKey(ControlKey(t)).Close()
    End Sub

    ''' <summary>
    ''' Deletes the key that RegisterControl created.
    ''' </summary>
    Public Sub UnregisterControl(ByVal t As Type)
        Registry.ClassesRoot.DeleteSubKey(ControlKey(t), False)
    End Sub

End Module
