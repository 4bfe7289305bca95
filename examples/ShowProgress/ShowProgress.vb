' Shows the web server's start-up progress dialog as setup does: the bar moves, then the text changes.
Module ShowProgress

    Sub Main()
        Dim dialog As New ServiceStartProgress()
        dialog.Show()
        For mark As Byte = 0 To 100 Step 20
            dialog.setPbar(mark)
            Console.WriteLine("Progress: " & mark)
            Application.DoEvents()
            Threading.Thread.Sleep(300)
        Next
        dialog.setLabel("Web Server started.")
        Application.DoEvents()
        Threading.Thread.Sleep(1000)
        dialog.Close()
    End Sub

End Module
