Module mainModule
    Sub Main(ByVal ParamArray params As String())
        Dim runForm As Boolean = True
        ' CodeBase holds the path this executable was loaded from, so the launch location decides
        ' which form runs.
        Dim calledFrom As String = System.Reflection.Assembly.GetExecutingAssembly.GetName().CodeBase

        If InStr(calledFrom, "\Hard Disk\LACT.exe") > 0 Then
            ' Run LACT.exe from the USB Storage rather than the Hard Disk.
            Dim fn As String = "\USB Storage\LACT.exe"
            ' If the USB Storage copy is missing, runForm stays True and the Hard Disk copy shows
            ' pnlScreen instead.
            If IO.File.Exists(fn) Then
                Call Process.Start(fn, "")
                runForm = False
            End If
        End If

        ' The USB Storage copy shows Update, never pnlScreen.
        If InStr(calledFrom, "\USB Storage\LACT.exe") > 0 Then
            Call Application.Run(New Update())
            runForm = False
        End If

        If runForm Then
            Application.Run(New pnlScreen())
        End If

        Application.Exit()
    End Sub
End Module
