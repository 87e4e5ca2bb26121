''' <summary>
''' The editor stand-in on its own UI thread with the plug-in loaded as the editor loads it. The
''' test thread works the UI through Invoke, and answers the dialogs and message boxes the plug-in
''' opens as a user would.
''' </summary>
Public Class Editor
    Public Shared ReadOnly Property Form As Main = StartEditor()

    Private Shared Function StartEditor() As Main
        Dim Started As Main = Nothing
        Dim Ready As New Threading.ManualResetEvent(False)
        Dim UiThread As New Threading.Thread(Sub()
                                                 Started = New Main
                                                 Started.LoadExtensionAssembly(GetType(AbiathRpcExtension).Assembly.Location)
                                                 AddHandler Started.Shown, Sub() Ready.Set()
                                                 Application.Run(Started)
                                             End Sub) With {.IsBackground = True}
        UiThread.SetApartmentState(Threading.ApartmentState.STA)
        UiThread.Start()
        Assert.True(Ready.WaitOne(60000), "the editor did not start")
        Return Started
    End Function

    Public Shared ReadOnly Property Plugin As AbiathRpcExtension
        Get
            Return If(Form IsNot Nothing, AbiathRpcExtension.Instance, Nothing)
        End Get
    End Property

    Public Shared Function OnUi(Of T)(Work As Func(Of T)) As T
        Return DirectCast(Form.Invoke(Work), T)
    End Function

    Public Shared Sub OnUi(Work As Action)
        Form.Invoke(Work)
    End Sub

    ''' <summary>Clicks a menu item without waiting, since it may open a modal dialog.</summary>
    Public Shared Sub Click(Item As Func(Of ToolStripItem))
        Later(Sub() Item().PerformClick())
    End Sub

    Public Shared Sub Later(Work As Action)
        Form.BeginInvoke(Work)
    End Sub

    Public Shared Function MenuItem(Name As String) As ToolStripItem
        Return OnUi(Function() Form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).SelectMany(Function(m) m.DropDownItems.Find(Name, False)).First)
    End Function

    ''' <summary>Waits for an open window of the given type that has been shown.</summary>
    Public Shared Function Dialog(Of T As Form)() As T
        Dim Found As T = Nothing
        ServerProcess.WaitFor(Function() OnUi(Function()
                                                  Found = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible)
                                                  Return Found IsNot Nothing
                                              End Function), GetType(T).Name)
        Return Found
    End Function

    ''' <summary>Waits for a message box, answers it and returns its text.</summary>
    Public Shared Function Message(Optional Answer As DialogResult = DialogResult.OK) As String
        Dim Box As Form = Nothing
        ServerProcess.WaitFor(Function() OnUi(Function()
                                                  Box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = "MessageBoxForm" AndAlso f.Visible)
                                                  Return Box IsNot Nothing
                                              End Function), "a message box")
        Dim Text = CStr(Box.GetType.GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Box))
        OnUi(Sub() Box.DialogResult = Answer)
        Return Text
    End Function

    ''' <summary>Connects through File > Connect AbiathRPC and the connection dialog.</summary>
    Public Shared Sub Connect(Port As Integer, Username As String, Password As String, Optional UsePassword As Boolean = True)
        Click(Function() DirectCast(Form.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems(2))
        Dim Settings = Dialog(Of ConnectionSettings)()
        OnUi(Sub()
                 Settings.TextServerAddress.Text = "localhost"
                 Settings.NumPort.Value = Port
                 Settings.CheckPassword.Checked = UsePassword
                 Settings.TextUsername.Text = Username
                 Settings.TextPassword.Text = Password
                 Settings.ButtonGo.PerformClick()
             End Sub)
    End Sub

    ''' <summary>Connects and waits until the remote level set is open.</summary>
    Public Shared Sub ConnectAndOpen(Host As ServerProcess, Username As String, Password As String, Optional UsePassword As Boolean = True)
        Connect(Host.Port, Username, Password, UsePassword)
        ServerProcess.WaitFor(Function() OnUi(Function() Plugin.Server IsNot Nothing), "the level set to open")
    End Sub

    ''' <summary>Drops the connection and the server, then closes the level set with File > Close.</summary>
    Public Shared Sub Disconnect(Host As ServerProcess)
        DirectCast(Plugin.Server, ICommunicationObject).Abort()
        Host.Dispose()
        OnUi(Sub() MenuItem("CloseToolStripMenuItem").PerformClick())
    End Sub
End Class
