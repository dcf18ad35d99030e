' The main window as the program starts it: shown, its load handlers run, then closed.
Imports _485_BurningTool

Module MainWindowTests
    Sub OpensAndCloses()
        Using form As New Form1()
            form.Show()
            Application.DoEvents()
            Check(form.Visible, "the window is not shown")
            Check(form.Controls.Find("DataGridView1", True).Length = 1, "the device table is missing")
            Check(form.Controls.Find("Btn_OpenPort", True).Length = 1, "the open-port button is missing")
            form.Close()
            Application.DoEvents()
        End Using
    End Sub
End Module
