' Tells the Visual Basic application framework to open MainForm first at startup.
Option Strict On
Option Explicit On


Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            ' My.Forms creates the default MainForm instance when first read.
            Me.MainForm = My.Forms.MainForm
        End Sub
    End Class

End Namespace
