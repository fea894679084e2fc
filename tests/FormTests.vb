Imports System.Data.SQLite
Imports System.Net
Imports System.Net.Sockets
Imports stubs

' Drives the window as its user does; the SQL Server and DDNS stand-ins run inside the tests.
Public Class FormTests
    Private Shared sqlServer As SqlServerStub
    ''' <summary>
    ''' Each test gets a fresh folder, because xUnit makes a new instance per test, so the form's
    ''' config database starts empty every time.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly boxes As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks only while messages are pumped, that is, inside DoEvents,
    ''' WaitFor or ShowDialog.
    ''' </summary>
    Private ReadOnly watch As New Timer With {.Interval = 100, .Enabled = True}

    Public Sub New()
        ' Closes and records every message box the window shows.
        AddHandler watch.Tick, Sub()
                                   ' ToArray copies the collection first, because closing a form
                                   ' removes it from OpenForms during the loop.
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       ' Any open form other than the window under test counts as
                                       ' a message box, and only its title is recorded, so
                                       ' Assert.Empty(boxes) means no such form appeared.
                                       If Not TypeOf box Is FormRemoteConStrAgente Then boxes.Add(box.Text) : box.Close()
                                   Next
                               End Sub
    End Sub

    Private Shared ReadOnly Property SqlPort As Integer
        Get
            If sqlServer Is Nothing Then sqlServer = New SqlServerStub(0, New FormRemoteConStrAgente().PW2014, AppDomain.CurrentDomain.BaseDirectory)
            Return sqlServer.Port
        End Get
    End Property

    Private Function Open() As FormRemoteConStrAgente
        Dim form As New FormRemoteConStrAgente With {.AppPath = dir}
        form.Show()
        ' DoEvents lets the Load and Shown handlers run before the test reads the controls.
        Application.DoEvents()
        Return form
    End Function

    Private Shared Sub WaitFor(done As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(20)
        ' WaitFor gives up silently after 20 seconds, leaving the assertion that follows it to
        ' report the failure.
        While Not done() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Function Query(form As FormRemoteConStrAgente, sql As String, Optional value As String = Nothing) As List(Of String)
        Dim values As New List(Of String)
        ' The form keeps its settings in <AppName>.db3 under AppPath. Each row comes back as its
        ' columns joined by "|", with NULL shown as an empty field because DBNull.ToString gives
        ' "".
        Using conn As New SQLiteConnection("Data Source=" & Path.Combine(dir, form.AppName & ".db3")), cmd As New SQLiteCommand(sql, conn)
            conn.Open()
            ' @value is always bound, even for queries that do not use it, so one helper serves
            ' both reads and updates.
            cmd.Parameters.AddWithValue("@value", value)
            Using reader As SQLiteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    values.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i).ToString())))
                End While
            End Using
        End Using
        Return values
    End Function

    <Fact>
    Public Sub FirstStartCreatesConfigAndLaterStartKeepsIt()
        Dim form As FormRemoteConStrAgente = Open()
        Assert.Equal("连接未设置", form.ToolStripStatusLabel_AutoBakInfo.Text)
        ' On a first start there are three config rows, each with an empty value.
        Assert.Equal({"ConnectionString|", "ddns|", "remark|"}, Query(form, "select name, value from config order by ID"))
        form.Close()
        Query(form, "update config set value = @value where name = 'remark'", "kept")
        form = Open()
        Assert.Equal({"ConnectionString|", "ddns|", "remark|kept"}, Query(form, "select name, value from config order by ID"))
        Assert.Equal("", form.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub StartWithSavedConnectionTestsItAgain()
        ' The fourth field is empty, so the password that works here is the one the form itself
        ' falls back to.
        Dim saved As String = "127.0.0.1,ds_shop," & SqlPort & ",,sqlexpress"
        Dim form As FormRemoteConStrAgente = Open()
        form.Close()
        Query(form, "update config set value = @value where name = 'ConnectionString'", saved)
        form = Open()
        Assert.Equal("成功连接", form.ToolStripStatusLabel_AutoBakInfo.Text)
        Assert.Empty(boxes)
        Assert.Equal(saved, form.MySettingsConnectionString)
        Assert.Equal("127.0.0.1", form.TextBoxServername.Text)
        Assert.Equal({saved}, Query(form, "select value from config where name = 'ConnectionString'"))
        form.Close()
    End Sub

    <Fact>
    Public Sub TestFallsBackToThe2014PasswordAndSaves()
        Dim form As FormRemoteConStrAgente = Open()
        form.TextBoxServername.Text = "127.0.0.1"
        form.ComboBoxPort.Text = SqlPort.ToString()
        form.Button1.PerformClick()
        Assert.Equal("成功连接", form.ToolStripStatusLabel_AutoBakInfo.Text)
        Assert.True(form.CheckBoxV14.Checked)
        ' The saved string keeps the fourth field empty even though CheckBoxV14 ends checked, and
        ' ddns is saved as "False".
        Assert.Equal({"127.0.0.1,ds_shop," & SqlPort & ",,sqlexpress", "False"},
                     Query(form, "select value from config where name in ('ConnectionString', 'ddns') order by ID"))
        Assert.Empty(boxes)
        form.Close()
    End Sub

    <Fact>
    Public Sub TestWithEmptyHostDoesNothing()
        Dim form As FormRemoteConStrAgente = Open()
        form.Button1.PerformClick()
        Assert.Null(form.constr)
        Assert.Equal("连接未设置", form.ToolStripStatusLabel_AutoBakInfo.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub ConnectionStringsAndErrors()
        Dim form As FormRemoteConStrAgente = Open()
        ' A port is taken and released at once, so nothing listens on it and the connection is
        ' refused.
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim closedPort As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        Assert.Contains("Password=" & form.PW2014 & ";", form.exp_sql_ConnectionString(False, "127.0.0.1,ds_shop," & SqlPort & ",v14,sqlexpress"))
        ' Here the database name comes from the fourth field, "ds", and the password is passed
        ' through IsEncryptString as a sixth field.
        Assert.Contains("Initial Catalog=ds_shop;", form.exp_sql_ConnectionString(False, "127.0.0.1,," & SqlPort & ",ds,sqlexpress," & form.IsEncryptString(form.PW2014, 10, True)))
        Assert.StartsWith(" 连接错误 ", form.exp_sql_ConnectionString(False, "127.0.0.1,ds_shop," & closedPort & ",v14,sqlexpress"))
        Assert.StartsWith(" 连接错误 ", form.exp_sql_ConnectionString(False, "127.0.0.1,no_such_db," & SqlPort & ",,sqlexpress"))
        ' With a third argument, a failed connection yields "ERROR" instead of the " 连接错误 "
        ' message.
        Assert.Equal("ERROR", form.exp_sql_ConnectionString(False, "127.0.0.1,no_such_db," & SqlPort & ",v14,sqlexpress", "shop"))
        form.Close()
    End Sub

    <Fact>
    Public Sub DdnsGivesTheServerAddress()
        Dim users As New Dictionary(Of String, String()) From {{"shop1", {"secret", "127.0.0.1:" & SqlPort}}}
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & New DdnsStub(0, users).Port)
        Dim form As FormRemoteConStrAgente = Open()
        form.TextBoxServername.Text = "shop1"
        form.TextBoxDDNSPW.Text = "secret"
        form.ComboBoxPort.Text = SqlPort.ToString()
        form.CheckBoxSQLDDNS1.Checked = True
        form.Button1.PerformClick()
        Assert.Equal("成功连接", form.ToolStripStatusLabel_AutoBakInfo.Text)
        Assert.Equal({"True"}, Query(form, "select value from config where name = 'ddns'"))
        Assert.Equal("F", form.exp_sql_ConnectionString(True, "shop1&pw=" & form.IsEncryptString("wrong", 5, True) & ",ds_shop," & SqlPort))
        form.Close()
    End Sub

    <Fact>
    Public Sub DownloadCopiesTheProducts()
        Dim form As FormRemoteConStrAgente = Open()
        ' Before any successful test the download refuses to start and asks for a connection test.
        form.ButtonBAK.PerformClick()
        Assert.Equal("请先测试连接", form.ToolStripStatusLabel_AutoBakInfo.Text)
        form.TextBoxServername.Text = "127.0.0.1"
        form.ComboBoxPort.Text = SqlPort.ToString()
        form.CheckBoxV14.Checked = True
        ' A download that fails part-way leaves no open transaction that stops the next one.
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "old_shop.sql"), "CREATE TABLE Products (UserCode nvarchar(50));")
        form.TextBoxDB.Text = "old_shop"
        form.ButtonBAK.PerformClick()
        WaitFor(Function() form.ToolStripStatusLabel_AutoBakInfo.Text.StartsWith("备份出错"))
        Assert.StartsWith("备份出错:", form.ToolStripStatusLabel_AutoBakInfo.Text)
        form.TextBoxDB.Text = "ds_shop"
        ' The connection is tested again so that the download uses ds_shop rather than old_shop.
        form.Button1.PerformClick()
        form.ButtonBAK.PerformClick()
        WaitFor(Function() form.ToolStripStatusLabel_AutoBakInfo.Text.EndsWith("备份完成"))
        Assert.Matches("^\d\d'\d\d 备份完成$", form.ToolStripStatusLabel_AutoBakInfo.Text)
        Dim rows As List(Of String) = Nothing
        ' Rows are polled until all three appear, since the finished status text may be shown
        ' before the local write is visible.
        WaitFor(Function()
                    rows = Query(form, "select UserCode, BarCode, ProductName, UnitPrice, PricePurchase, Tax, UnitsInStock from Products order by ProductID")
                    Return rows.Count = 3
                End Function)
        ' B100 has no barcode, so its empty field shows that a NULL from SQL Server arrives as
        ' NULL or empty.
        Assert.Equal({"A001|6901234567890|可口可乐 330ml|2.5|1.2|0.21|120.5", "A002|6909876543210|矿泉水 550ml|1|0.45|0.1|80", "B100||O'Brien 饼干|3.75|0|0.21|0"}, rows)
        Assert.Empty(boxes)
        form.Close()
    End Sub

    <Fact>
    Public Sub OkSetsConstrAndClosesWithOK()
        Dim form As New FormRemoteConStrAgente With {.AppPath = dir}
        ' ShowDialog blocks, so the input is typed and OK clicked from the Shown handler inside
        ' the modal loop.
        AddHandler form.Shown, Sub()
                                   form.TextBoxServername.Text = "shop"
                                   form.TextBoxDDNSPW.Text = "secret"
                                   form.OK_Button.PerformClick()
                               End Sub
        Assert.Equal(DialogResult.OK, form.ShowDialog())
        ' With only the host and DDNS password filled, the defaults ds_shop, 1433 and sqlexpress
        ' fill the rest. The DDNS password is stored encrypted after "&pw=" in the host field.
        Assert.Equal("shop&pw=" & form.IsEncryptString("secret", 5, True) & ",ds_shop,1433,,sqlexpress", form.constr)
    End Sub

    <Fact>
    Public Sub CancelClosesWithCancel()
        Dim form As New FormRemoteConStrAgente With {.AppPath = dir}
        ' Cancel ends the dialog with DialogResult.Cancel.
        AddHandler form.Shown, Sub() form.Cancel_Button.PerformClick()
        Assert.Equal(DialogResult.Cancel, form.ShowDialog())
    End Sub
End Class
