' Does the CAD host's part, so that the plug-in can be tried without it: loads a scene file into
' the SDK stand-in (stubs/KDSDK), creates the plug-in, hands it a call-params block for the event's
' object and writes the resulting scene to standard output. Run it in the host's folder, which
' holds space.ini and Plugins/lorravel.
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 OrElse Array.IndexOf({"place", "finish", "scene"}, args(0)) < 0 OrElse
           (args(0) <> "scene" AndAlso args.Length < 3) Then
            Console.Error.WriteLine("usage: Host place|finish|scene <scene file> [object id]")
            Return 2
        End If
        Directory.CreateDirectory(Path.Combine("Plugins", "lorravel"))
        Using reader As New StreamReader(args(1), Encoding.UTF8)
            KDSDK.Scene.Load(reader)
        End Using

        Dim plugin As Object = CreateObject("lorravel.Plugin")
        Select Case args(0)
            Case "place" : plugin.OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(CInt(args(2))))
            Case "finish" : plugin.OnObjectFinishesAfter(KDSDK.Appli.CallParamsFor(CInt(args(2))))
            Case Else : plugin.OnSceneGenericFinishesAfter(KDSDK.Appli.CallParamsFor())
        End Select

        KDSDK.Scene.Save(New StreamWriter(Console.OpenStandardOutput(), New UTF8Encoding(False)))
        Return 0
    End Function
End Module
