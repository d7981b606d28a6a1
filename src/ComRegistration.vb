''' <summary>
''' Adds to and removes from the class's CLSID key the entries that make a COM container treat
''' the class as an ActiveX control.
''' </summary>
Friend Module ComRegistration

    ' OLEMISC_RECOMPOSEONRESIZE Or OLEMISC_INSIDEOUT Or OLEMISC_ACTIVATEWHENVISIBLE Or
    ' OLEMISC_SETCLIENTSITEFIRST
    Private Const MiscStatus As Integer = 131457

    Private Function ClsidKeyName(ByVal t As Type) As String
        Return "CLSID\" & t.GUID.ToString("B").ToUpper()
    End Function

    Friend Sub RegisterControl(ByVal t As Type)
        ' A COM assembly's GuidAttribute is its type library id.
        Dim typeLib As GuidAttribute = CType(Attribute.GetCustomAttribute(t.Assembly, GetType(GuidAttribute)), GuidAttribute)
        Dim version As Version = t.Assembly.GetName().Version

        Dim clsid As String = Registry.ClassesRoot.Name & "\" & ClsidKeyName(t)

        Registry.ClassesRoot.CreateSubKey(ClsidKeyName(t) & "\Control").Close()
        Registry.SetValue(clsid & "\MiscStatus", "", MiscStatus.ToString())
        Registry.SetValue(clsid & "\MiscStatus\1", "", MiscStatus.ToString())
        Registry.SetValue(clsid & "\TypeLib", "", New Guid(typeLib.Value).ToString("B").ToUpper())
        Registry.SetValue(clsid & "\Version", "", version.Major & "." & version.Minor)
    End Sub

    Friend Sub UnregisterControl(ByVal t As Type)
        Using clsid As RegistryKey = Registry.ClassesRoot.OpenSubKey(ClsidKeyName(t), True)
            If clsid Is Nothing Then Return
            clsid.DeleteSubKey("Control", False)
            clsid.DeleteSubKeyTree("MiscStatus", False)
            clsid.DeleteSubKey("TypeLib", False)
            clsid.DeleteSubKey("Version", False)
        End Using
    End Sub

End Module
