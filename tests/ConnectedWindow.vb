''' <summary>
''' The default MainForm connected once to a stand-in adapter, shared by the tests that need it.
''' </summary>
Friend Module ConnectedWindow
    Friend Adapter As Global.ELM327.Elm327

    Friend Function Connect() As Global.OBDXR.MainForm
        Dim main = Global.OBDXR.My.MyProject.Forms.MainForm
        If Adapter Is Nothing Then
            Dim port = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "window-port")
            Adapter = New Global.ELM327.Elm327(port)
            main.Show()
            main.portBox.Text = port
            CloseDialogs(AddressOf main.connectButton.PerformClick)
        End If
        Return main
    End Function

    ''' <summary>Runs action, closing each dialog that it shows.</summary>
    Friend Sub CloseDialogs(ByVal action As Action)
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each shown In Application.OpenForms.Cast(Of Form)().ToList()
                                           If shown.Modal Then shown.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
    End Sub
End Module
