Namespace My
    ' Names the form that the compiler-supplied Sub Main opens.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.HotWireGcodeStreamer.GcodeStreamer
        End Sub
    End Class
End Namespace
