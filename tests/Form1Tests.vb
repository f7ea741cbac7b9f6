''' <summary>
''' Runs Form1 as the program creates it, on the stand-ins of stubs/ (the Makefile's test target
''' finds them). Form1 reads qmconfig from this assembly's folder.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Folder of the assembly that holds Form1; qmconfig is written here so that the form reads it.
    ''' </summary>
    Private ReadOnly Dir As String = Path.GetDirectoryName(GetType(Form1).Assembly.Location)

    ''' <summary>
    ''' With PORTMAP=6000,QMSYS,10 the form shows ports 6000 through 6000+10-1 = 6009, as the test
    ''' below expects.
    ''' </summary>
    Private Const GoodConfig As String = "[QM]" & vbLf & "PORTMAP=6000,QMSYS,10" & vbLf &
        "[QMSRVR]" & vbLf & "PORT=5000" & vbLf & "QMCLIENT=5001" & vbLf

    Private Function NewForm(ByVal Config As String, Optional ByVal Win9x As Boolean = False) As Form1
        ' Every call overwrites qmconfig, so it must run before the form is built.
        File.WriteAllText(Path.Combine(Dir, "qmconfig"), Config)
        ' Setting Nothing removes the variable, so a Win9x run does not carry over to later forms.
        Environment.SetEnvironmentVariable("STUB_WIN9X", If(Win9x, "1", Nothing))
        ' The port label is checked without Show, so the constructor already reads qmconfig and
        ' fills it in.
        Return New Form1()
    End Function

    Private Shared Function Text(ByVal F As Form, ByVal Name As String) As String
        ' Looks up a control by its Name; an unknown name yields Nothing and the Text access
        ' throws.
        Return F.Controls(Name).Text
    End Function

    ''' <summary>
    ''' Lets the message loop, and so Timer1, run until Condition holds or ten seconds pass.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Dim Deadline As Date = Now.AddSeconds(10)
        ' Each pass pumps pending messages so timer ticks can update labels, then sleeps 50 ms
        ' before checking again.
        While Not Condition() And Now < Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        ' Checks once more so the result reflects the state at the deadline.
        Return Condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops any QMSvc or QMSrvr.exe process the tests started, matched on the end of its
        ' command line, and waits so the next test starts from stopped.
        Process.Start("pkill", "-f ""/(QMSvc|QMSrvr\.exe)$""").WaitForExit()
        Environment.SetEnvironmentVariable("STUB_WIN9X", Nothing)
    End Sub

    <Fact>
    Public Sub ConfigThatIsRejectedClosesTheForm()
        ' A PORT value that is not a number makes the form dispose itself once shown.
        Using F As Form1 = NewForm("[QMSRVR]" & vbLf & "PORT=x42" & vbLf)
            F.Show()
            Assert.True(F.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub PortsShowWhatQmconfigSays()
        Using F As Form1 = NewForm(GoodConfig)
            Assert.Equal("Ports:  Telnet = 5000, QMClient = 5001" & vbCrLf & "Mapped = 6000-6009",
                         Text(F, "lblPorts"))
        End Using
        ' With a count of 1 a single port is shown, and an empty PORT yields 4242 for Telnet and
        ' 4243 for QMClient.
        Using F As Form1 = NewForm("[QM]" & vbLf & "PORTMAP=6000,QMSYS,1" & vbLf &
                                   "[QMSRVR]" & vbLf & "PORT=" & vbLf)
            Assert.Equal("Ports:  Telnet = 4242, QMClient = 4243" & vbCrLf & "Mapped = 6000",
                         Text(F, "lblPorts"))
        End Using
        Using F As Form1 = NewForm(GoodConfig, Win9x:=True)
            ' On Win9x the label has no Mapped line.
            Assert.Equal("Ports:  Telnet = 5000, QMClient = 5001", Text(F, "lblPorts"))
        End Using
    End Sub

    <Fact>
    Public Sub StartAndStopTheNtService()
        Using F As Form1 = NewForm(GoodConfig)
            F.Show()
            Dim Start = CType(F.Controls("cmdStart"), Button), StopButton = CType(F.Controls("cmdStop"), Button)
            Assert.Equal("QMSvc is stopped", Text(F, "lblState"))
            Assert.True(Start.Enabled)
            Assert.False(StopButton.Enabled)

            ' The click handler returns before the state label changes, so the test polls.
            Start.PerformClick()
            Assert.True(WaitFor(Function() Text(F, "lblState") = "QMSvc is running"))
            Assert.False(Start.Enabled)

            StopButton.PerformClick()
            ' Stop is disabled at once, before the state reports stopped.
            Assert.False(StopButton.Enabled)
            Assert.True(WaitFor(Function() Text(F, "lblState") = "QMSvc is stopped"))
            Assert.True(Start.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub StartAndStopQMSrvrOnWindows9x()
        Using F As Form1 = NewForm(GoodConfig, Win9x:=True)
            F.Show()
            Assert.Equal("QMSrvr is stopped", Text(F, "lblState"))

            CType(F.Controls("cmdStart"), Button).PerformClick()
            Assert.True(WaitFor(Function() Text(F, "lblState") = "QMSrvr is running"))

            CType(F.Controls("cmdStop"), Button).PerformClick()
            Assert.True(WaitFor(Function() Text(F, "lblState") = "QMSrvr is stopped"))
        End Using
    End Sub

    <Fact>
    Public Sub CloseButtonClosesTheWindow()
        ' No Using is needed, since the close click disposes the form.
        Dim F As Form1 = NewForm(GoodConfig)
        F.Show()
        CType(F.Controls("cmdClose"), Button).PerformClick()
        Assert.True(F.IsDisposed)
    End Sub
End Class
