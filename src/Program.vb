''' <summary>
''' Chooses a startup mode from the command line. With --self-test, it runs SelfTests.Run
''' synchronously, uses its result as the exit code and shows no window. Otherwise it shows
''' MainForm. With --smoke-test, the form's Shown handler lets the window paint, saves a screen
''' capture of it as interface-preview.png in the current directory, and then closes the form, which
''' ends Application.Run.
''' </summary>
Friend Module Program
    <STAThread>
    Sub Main(args As String())
        If args.Contains("--self-test") Then
            Environment.ExitCode = SelfTests.Run().GetAwaiter().GetResult()
            Exit Sub
        End If
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Dim form As New MainForm()
        If args.Contains("--smoke-test") Then
            AddHandler form.Shown, Sub()
                                       ' Mono's DrawToBitmap paints no child controls, so the window is
                                       ' copied from the screen once DoEvents has let it paint.
                                       Application.DoEvents()
                                       Using bmp As New Drawing.Bitmap(form.Width, form.Height), g = Drawing.Graphics.FromImage(bmp)
                                           g.CopyFromScreen(form.Location, Drawing.Point.Empty, form.Size)
                                           bmp.Save(IO.Path.Combine(Environment.CurrentDirectory, "interface-preview.png"))
                                       End Using
                                       form.Close()
                                   End Sub
        End If
        Application.Run(form)
    End Sub
End Module
