''' <summary>
''' The start of the program.
''' </summary>
Module Program
    <STAThread()>
    Sub Main()
        frmMain.RunApplication()
    End Sub
End Module
