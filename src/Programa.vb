''' <summary>Arranque del programa: tema, base de datos, licencia, login y ventana principal.</summary>
Module Programa

    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        TemaPribera.IniciarTema()
        Try
            ' If the database cannot open, Main returns before any window runs, so the program
            ' ends.
            BaseDatos.Inicializar()
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir la base de datos: " & ex.Message, "JalnoLin", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' A valid licence skips the dialog. Closing the dialog without OK ends the program.
        If Not LicenciaService.ObtenerEstado().EstaVigente Then
            Using f As New frmLicencia(True)
                If f.ShowDialog() <> DialogResult.OK Then Return
            End Using
        End If
        Using login As New frmLogin()
            If login.ShowDialog() <> DialogResult.OK Then Return
        End Using
        ' The program ends when the main window closes.
        Application.Run(New frmPrincipal())
    End Sub

End Module
