''' <summary>
''' Plays the COM host's part, which cannot run here: registers InteropConvert for COM as regasm
''' does, sites it on a form, and prints the subtitles of the Timed Text file named on the command
''' line through the control.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        GetType(InteropConvert).GetMethod("Register", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {GetType(InteropConvert)})
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey("CLSID\{" & InteropConvert.ClassId.ToUpper() & "}\Control")
            Console.WriteLine("Registered as an ActiveX control: " & key.Name)
        End Using

        Using host As New Form()
            Dim control As New InteropConvert()
            host.Controls.Add(control)
            host.Show()
            Application.DoEvents()

            Dim szError As String = Nothing
            Dim subtitles() As InteropConvert.SUBTITLE = control.GetTTSubtitles(args(0), szError)
            host.Close()
            If subtitles Is Nothing Then
                Console.WriteLine(szError)
                Return 1
            End If
            For Each subtitle As InteropConvert.SUBTITLE In subtitles
                Console.WriteLine(subtitle.CueIn & " --> " & subtitle.CueOut & " [" & subtitle.hAlign & "/" & subtitle.vAlign & "] " & subtitle.Text.Replace(Environment.NewLine, " | "))
            Next
        End Using
        Return 0
    End Function

End Module
