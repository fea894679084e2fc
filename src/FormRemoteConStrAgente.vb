Imports System.Threading
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.IO
Imports System.Net

Public Class FormRemoteConStrAgente
    ''' <summary>
    ''' Shared between the worker thread and Timer1_Tick: SyncProducts sets it to the remote
    ''' Products row count and subtracts one per inserted row, so the timer shows the rows still to
    ''' copy. The failure path sets it to 10, which is the value Timer1_Tick stops on.
    ''' </summary>
    Dim sync_count As Integer
    ''' <summary>
    ''' Compact comma-separated settings string built from the form controls: server (with an
    ''' optional shifted "&amp;pw=" part), database, port, "v14" or empty, and instance name.
    ''' Callers read it after the dialog returns OK.
    ''' </summary>
    Public constr As String
    ''' <summary>
    ''' The one SQLite connection that SQLite_init opens. It is used both on the UI thread
    ''' (SQLite_quiry) and on the SyncProducts worker thread.
    ''' </summary>
    Private conn As SQLiteConnection
    ''' <summary>
    ''' Started by SyncProducts and read by Timer1_Tick and by the completion message, so elapsed
    ''' time is measured from the start of the copy.
    ''' </summary>
    Private sw As Stopwatch


    Public AppPath As String = Application.StartupPath
    Public AppName As String = IO.Path.GetFileName(Application.ExecutablePath)
    ''' <summary>
    ''' Compact form of the last connection that tested successfully. It is loaded from and saved to
    ''' the config table.
    ''' </summary>
    Public MySettingsConnectionString As String = ""
    ''' <summary>
    ''' Full SqlClient connection string produced by exp_sql_ConnectionString after a successful
    ''' test. SyncProducts uses it for every remote query, and ButtonBAK_Click checks whether it is
    ''' empty to decide if a test must run first.
    ''' </summary>
    Public MySettingsConnectionStringReal As String = ""
    Public PW2014 As String = "PW2014_PLACEHOLDER"
    ''' <summary>
    ''' Status text passed to show_info. It is written from both threads and then marshalled to the
    ''' UI through Invoke.
    ''' </summary>
    Public publicinfo As String = ""

    ''' <summary>
    ''' Opens the local settings database before anything reads it. If a non-empty saved connection
    ''' exists, it restores the DDNS flag and retests that connection at once. A value of "false"
    ''' means SQLite_quiry failed, so no test runs in that case.
    ''' </summary>
    Private Sub FormRemoteConStrAgente_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Application.DoEvents()
        SQLite_init()
        TextBoxDB.Text = "ds_shop"
        ComboBoxPort.SelectedIndex = 0
        ComboBoxSQLexpress.SelectedIndex = 0
        ' The saved compact string is also shown as the window title until show_info replaces it.
        MySettingsConnectionString = SQLite_quiry("select value from  config where name='ConnectionString'")
        Me.Text = MySettingsConnectionString
        If MySettingsConnectionString.Length > 0 And (MySettingsConnectionString <> "false") Then
            Dim ddns As String = SQLite_quiry("select value from  config where name='ddns'")
            ToolStripStatusLabel_AutoBakInfo.Text = "正在测试连接"
            ' The ddns row holds the text "True" or "False" written by sql(), and the string is
            ' converted to Boolean on assignment. An empty row (fresh database) yields False.
            CheckBoxSQLDDNS1.Checked = IIf(ddns.Length > 0, ddns, False)
            sql(CheckBoxSQLDDNS1.Checked, MySettingsConnectionString, False)
        End If

    End Sub
#Region "内存"
    ''' <summary>
    ''' Field order and 32-bit widths follow the native MEMORYSTATUS layout, so the structure can be
    ''' passed ByRef to GlobalMemoryStatus. Amounts are in bytes.
    ''' </summary>
    Friend Structure MEMORYSTATUS
        Dim dwLength As UInt32
        Dim dwMemoryLoad As UInt32
        Dim dwTotalPhys As UInt32
        Dim dwAvailPhys As UInt32
        Dim dwTotalPageFile As UInt32
        Dim dwAvailPageFile As UInt32
        Dim dwTotalVirtual As UInt32
        Dim dwAvailVirtual As UInt32
    End Structure

    ''' <summary>
    ''' Imported from CoreDll.Dll. If the library or entry point cannot be loaded, the call throws,
    ''' and GetMemory catches it.
    ''' </summary>
    Friend Declare Function GlobalMemoryStatus Lib "CoreDll.Dll" _
        (ByRef ms As MEMORYSTATUS) As Int32

    ''' <summary>
    ''' Returns the filled structure. On any exception it returns a zeroed structure instead, so
    ''' NowMemory then reports 0 MB rather than failing inside the timer tick.
    ''' </summary>
    Friend Function GetMemory() As MEMORYSTATUS
        Try
            Dim ms As New MEMORYSTATUS
            GlobalMemoryStatus(ms)
            Return ms
        Catch ex As Exception
            Return New MEMORYSTATUS
        End Try
    End Function
    
    ''' <summary>
    ''' Converts available physical bytes to megabytes, with CInt rounding. For example, 536870912
    ''' bytes gives 536870912/1024/1024 = 512, so the result is ":512 MB".
    ''' </summary>
    Public Function NowMemory() As String
        Return ":" & CInt(GetMemory.dwAvailPhys / 1024 / 1024) & " MB"
    End Function

#End Region


    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The remote-server password is stored shifted up by 5 (see IsEncryptString), and
        ' enCrakPname reverses the shift before a DDNS lookup. The "&pw=" part is added only when
        ' a password was typed.
        Dim name As String = TextBoxServername.Text & IIf(TextBoxDDNSPW.TextLength > 0, "&pw=" & IsEncryptString(TextBoxDDNSPW.Text, 5, True), "")
        ' Field order must match what exp_sql_ConnectionString parses: index 0 server, 1 database,
        ' 2 port, 3 password type, 4 instance. An unchecked V14 box leaves index 3 empty, which
        ' selects the default password.
        constr = name & "," & TextBoxDB.Text & "," & ComboBoxPort.Text & "," & IIf(CheckBoxV14.Checked, "v14", "") & "," & ComboBoxSQLexpress.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Undoes the 5-character shift on the "&amp;pw=" part of a server name, leaving the host part
    ''' unchanged. For example, "host&amp;pw=fgh" becomes "host&amp;pw=abc". The check is &gt; 0, so
    ''' a name with no host before "&amp;pw=", or with no marker, is returned as is.
    ''' </summary>
    Function enCrakPname(ByVal servername As String) As String
        Dim strArr(2) As String
        If servername.IndexOf("&pw=") > 0 Then '含有远程服务器密码
            strArr(0) = servername.Substring(0, servername.IndexOf("&pw="))
            ' Takes everything after the first "&pw=" marker, so any later "&pw=" text stays in
            ' the password part.
            strArr(1) = servername.Substring(servername.IndexOf("&pw=") + 4, servername.Length - servername.IndexOf("&pw=") - 4)
            strArr(1) = IsEncryptString(strArr(1), 5, False)
            servername = strArr(0) & "&pw=" & strArr(1)
        End If

        Return servername
    End Function

    ''' <summary>
    ''' Shifts each character's ASCII code up (encrypt) or down (decrypt) by offset. Encrypting
    ''' "abc" with offset 5 gives "fgh", and decrypting "fgh" gives "abc".
    ''' </summary>
    Function IsEncryptString(ByVal EncryptString As String, ByVal offset As Integer, ByVal IsEncrypt As Boolean) As String
        Dim strTemp As String = String.Empty
        Dim CovByte() As Byte
        Dim SCovString As Integer

        Dim CEncoding As System.Text.Encoding = System.Text.Encoding.ASCII

        For i As Integer = 0 To EncryptString.Length - 1
            ' ASCII encoding turns any non-ASCII character into '?' (63) before the shift, so such
            ' characters do not survive a round trip.
            CovByte = CEncoding.GetBytes(EncryptString(i).ToString())
            SCovString = Convert.ToInt32(CovByte(0))

            If IsEncrypt = True Then
                SCovString = SCovString + offset
            Else
                SCovString = SCovString - offset
            End If

            Dim bytesString(0) As Byte
            ' Convert.ToByte throws for results below 0 or above 255. For example, decrypting a
            ' character whose code is below offset throws, and the exception reaches the caller.
            ' Codes 128–255 decode back as '?'.
            bytesString(0) = Convert.ToByte(SCovString)
            strTemp = strTemp & CEncoding.GetString(bytesString, 0, bytesString.Length)
        Next
        Return strTemp
    End Function


#Region "SQLite Sql语句: 新建表,执行语句,执行查询"


    ''' <summary>
    ''' The settings database file is named after the executable and placed next to it: "&lt;startup
    ''' path&gt;\&lt;exe name&gt;.db3". Every exception is swallowed here. If conn is never created,
    ''' later SQLite_quiry calls return "false".
    ''' </summary>
    Sub SQLite_init()
        Try
            Dim NeedCreate As Boolean = False

            ' The table is created and seeded only when the file did not exist, so an existing
            ' file is assumed to already have the config table.
            If Not System.IO.File.Exists(AppPath + "\" + AppName + ".db3") Then
                SQLiteConnection.CreateFile(AppPath + "\" + AppName + ".db3")
                NeedCreate = True
            End If
            conn = New SQLiteConnection("Data Source=" + AppPath + "\" + AppName + ".db3;Version=3;Foreign Keys=False;")

            If conn.State <> ConnectionState.Open Then
                conn.Open()
            End If

            Dim cmd As SQLiteCommand = New SQLiteCommand(conn)
            ' Seeds exactly three rows (ConnectionString, ddns, remark) with empty values. The
            ' update statements in sql() rely on these rows existing, because they update and
            ' never insert.
            If NeedCreate = True Then
                cmd.CommandText = "create table if not exists [config] (ID  integer PRIMARY KEY AUTOINCREMENT NOT NULL,	name varchar(128) COLLATE NOCASE,value nvarchar(300) NOT NULL COLLATE NOCASE);" '创建的语句
                cmd.ExecuteNonQuery()
                cmd.CommandText = "insert into config  (name,value)  values ('ConnectionString','')"     '插入的语句	
                cmd.ExecuteNonQuery()
                cmd.CommandText = "insert into config  (name,value)  values ('ddns','')"     '插入的语句
                cmd.ExecuteNonQuery()
                cmd.CommandText = "insert into config  (name,value)  values ('remark','')"     '插入的语句
                cmd.ExecuteNonQuery()

            End If
            cmd.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as text. It returns "" when the result is null or
    ''' the command fails, and "false" when the SQL is empty or the connection cannot be opened. The
    ''' connection is reused, not closed.
    ''' </summary>
    Function SQLite_quiry(ByVal Sql_str As String) As String
        If Sql_str.Length = 0 Then
            Return "false"
        End If
        Try
            Dim re As Object = ""
            If conn.State <> ConnectionState.Open Then
                conn.Open()
            End If
            Dim cmd As New SQLiteCommand(conn)
            cmd.CommandText = Sql_str
            Try
                re = cmd.ExecuteScalar()
                ' A failed ExecuteScalar leaves re as "", so a missing table and a missing row
                ' look the same to callers.
                If Not re Is Nothing Then
                    re = re.ToString
                Else
                    re = ""
                End If
            Catch ex As Exception
            End Try
            cmd.Dispose()
            Return re.ToString
        Catch ex As Exception
            Return "false"
        End Try
    End Function

    ''' <summary>
    ''' Opens a new SqlConnection for each call. With no_msg True it returns the scalar as text (""
    ''' for null or a failed execute). With no_msg False it only executes and returns "". It returns
    ''' "错误" plus the message for command errors and "false" when the connection cannot open.
    ''' </summary>
    Function SQL_quiry(ByVal ConnectionString As String, ByVal Sql_str As String, Optional ByVal no_msg As Boolean = False) As String
        If Sql_str.Length = 0 Then
            Return "false"
        End If
        Try
            System.Windows.Forms.Application.DoEvents()
            Dim sqlconn As New SqlConnection(ConnectionString)
            sqlconn.Open()
            Try
                Dim sqlcom As New SqlCommand()
                sqlcom.Connection = sqlconn
                ' CommandTimeout is in seconds, so 600000 allows very long-running statements.
                sqlcom.CommandTimeout = 600000
                sqlcom.CommandText = Sql_str
                sqlcom.CommandType = CommandType.Text
                Dim retstringr As Object = ""
                If no_msg Then
                    Try
                        retstringr = sqlcom.ExecuteScalar()
                        If Not retstringr Is Nothing Then
                            retstringr = retstringr.ToString
                        Else
                            retstringr = ""
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    sqlcom.ExecuteScalar()

                End If
                Return retstringr.ToString
            Catch ex As Exception
                ' This path is reached only when building or configuring the command throws.
                ' Execution errors are handled in the branches above.
                Return "错误" & ex.Message
            Finally
                sqlconn.Close()
            End Try
        Catch ex As Exception
            Return "false"
        End Try

    End Function


#End Region

    '返回192.1268.1.4:12000
    Public Function getRegDDNS(ByVal url As String) As String
        ' Returns the response body as text (the comment above shows the expected "ip:port" form).
        ' It returns "F" for an empty body and "WebF" for any exception, including network
        ' failures and HTTP error statuses thrown by GetResponse.
        Try
            Dim httpReq As HttpWebRequest
            Dim httpResp As HttpWebResponse
            httpReq = WebRequest.Create(url)
            httpResp = httpReq.GetResponse()
            Dim respStream As Stream = httpResp.GetResponseStream()
            ' Encoding.Default decodes the body with the system ANSI code page.
            Dim respStreamReader As StreamReader = New StreamReader(respStream, System.Text.Encoding.Default)
            Dim tempstr As String = respStreamReader.ReadToEnd
            respStream.Close()
            If tempstr.Length = 0 Then
                Application.DoEvents()
                Return "F"
            Else
                Return tempstr
            End If

        Catch ex As Exception
            Return "WebF"
        End Try

    End Function
    '结果连接 192.168.1.2 or 192.168.1.2/sqlexpress 
    Function exp_sql_ConnectionString(ByVal DDNS As Boolean, ByVal ip As String, Optional ByVal name As String = "") As String
        ' Parses the compact string, builds a SqlClient connection string for user sa, and proves
        ' it by opening and closing a connection. On success it returns that string. Otherwise it
        ' returns "WebF"/"F" from the DDNS lookup, " 连接错误 " plus a message, or "ERROR" when name
        ' is given. It returns "" if anything outside the inner handlers throws.
        Try
            Dim str() As String = ip.Split(",")
            Dim remoteservername As String = ip
            Dim dbname As String = "ds_shop"
            Dim port As String = "1433"
            ' The default password is kept as a shifted literal and unshifted by 5 at run time.
            ' Parts 3 and 5 can override it.
            Dim password As String = IsEncryptString("6vf" & Chr(127) & "7|x}", 5, False)
            Dim sqlexpress As String = "sqlexpress"
            Dim sqlconstr_append As String = ""
            'ConnectionString
            '10.1.0.198,ds_shop,1200,v14,sqlexpress
            If str.Length > 0 Then
                ' Split always returns at least one element, so this branch always runs. With no
                ' commas, the whole input is the server.
                remoteservername = str(0)
            End If
            If str.Length > 1 Then
                If str(1).Length > 0 Then
                    dbname = str(1)
                End If
            End If
            If str.Length > 2 Then '设置了端口
                If str(2).Length > 0 Then
                    port = str(2)
                End If
            End If
            ' "v14" selects PW2014 and "ds" selects a second shifted literal (offset 10). Any
            ' other value keeps the default password.
            If str.Length > 3 Then '设置了密码类型
                Try
                    If str(3) = "v14" Then
                        password = PW2014
                    ElseIf str(3) = "ds" Then
                        password = IsEncryptString("V}@?<;?<>", 10, False)
                    End If
                Catch ex As Exception
                End Try
            End If
            If str.Length > 4 Then ';设置了数据库实例
                If str(4).Length > 0 Then
                    sqlexpress = str(4)
                End If
            End If
            ' A sixth part supplies the password directly, stored shifted by 10, and it overrides
            ' any choice made by part 3.
            If str.Length > 5 Then ';设置了数据库密码
                If str(5).Length > 0 Then
                    password = IsEncryptString(str(5), 10, False)
                End If
            End If


            Dim logstr = "\" & sqlexpress & "," & port & ";Initial Catalog=" & dbname & ";Persist Security Info=True;User ID=sa;Password=" & password & ";" & "Connect Timeout=3"

            ' Fills the form from the parsed values only when the server box is empty, which
            ' happens when Load tests the saved string. The V14 box is ticked only if the chosen
            ' password equals PW2014.
            If TextBoxServername.TextLength = 0 Then
                TextBoxServername.Text = remoteservername
                TextBoxDB.Text = dbname
                ComboBoxPort.Text = port
                CheckBoxV14.Checked = (password = PW2014)
                ComboBoxSQLexpress.Text = sqlexpress
            End If

            Dim conn As New SqlConnection
            If DDNS Then '采用DDNS
                ' The DDNS service is queried with the server name as the user, with its "&pw="
                ' part unshifted by enCrakPname.
                Dim remoteservername_str As String = "http://dvr.example/sql/?user=" & enCrakPname(remoteservername)
                Dim get_ddns_service As String = getRegDDNS(remoteservername_str)
                If get_ddns_service = "WebF" Or get_ddns_service = "F" Then
                    If name.Length > 0 Then
                        get_ddns_service = "ERROR"
                    End If
                    Return get_ddns_service
                Else
                    If get_ddns_service.IndexOf(":") > 0 Then
                        get_ddns_service = get_ddns_service.Substring(0, get_ddns_service.IndexOf(":"))
                    End If
                    conn.ConnectionString = "Data Source=" & get_ddns_service & logstr
                End If
            Else
                conn.ConnectionString = "Data Source=" & remoteservername & logstr
            End If
            Application.DoEvents()
            ' Opening and immediately closing the connection is the connection test. The string is
            ' returned only after a successful open.
            Try
                conn.Open()
                conn.Close()
                sqlconstr_append = conn.ConnectionString
            Catch ex As Exception
                Try
                    ' On a first failure, the open is retried once with PW2014 swapped in for the
                    ' password, and the V14 box is ticked if that works. If ip has fewer than four
                    ' parts, str(3) throws and the ex2 branch reports the error.
                    If Not (str(3) = "v14") Then
                        conn.ConnectionString = conn.ConnectionString.Replace(password, PW2014)
                        conn.Open()
                        CheckBoxV14.Checked = True
                        conn.Close()
                        sqlconstr_append = conn.ConnectionString
                    Else
                        sqlconstr_append = " 连接错误 " & ex.Message
                        If name.Length > 0 Then
                            sqlconstr_append = "ERROR"
                        End If
                    End If
                Catch ex2 As Exception
                    sqlconstr_append = " 连接错误 " & ex2.Message
                    If name.Length > 0 Then
                        sqlconstr_append = "ERROR"
                    End If
                End Try
            End Try
            ' sql() treats any result without "连接错误" as a working connection string.
            Return sqlconstr_append

        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Signature for marshalling timer() onto the UI thread with Invoke. The Boolean is passed but
    ''' timer() ignores it.
    ''' </summary>
    Private Delegate Sub Delegatetimer(ByVal enable As Boolean)
    ''' <summary>
    ''' Runs on a worker thread started by ButtonBAK_Click. It replaces the local SQLite Products
    ''' table with a full copy of the remote Products table, inside one BEGIN…COMMIT transaction,
    ''' and reports progress and results to the UI through Invoke. It needs
    ''' MySettingsConnectionStringReal to be set by a successful test first.
    ''' </summary>
    Private Sub SyncProducts()
        Try
            sw = Stopwatch.StartNew
            ' The remote count seeds the countdown shown by Timer1_Tick. A non-numeric reply such
            ' as "false" or an error text gives 0.
            Dim a As String = SQL_quiry(MySettingsConnectionStringReal, "select count(*) From Products", True)
            sync_count = IIf(IsNumeric(a), CInt(a), 0)
            If Me.InvokeRequired Then
                publicinfo = "远程数据:" & sync_count
                Me.Invoke(New ShowInfoDelegate(AddressOf Me.show_info), New Object() {publicinfo})
            End If
            Try
                Application.DoEvents()
                ' The local table is dropped before the copy, so previously copied rows are gone
                ' even if the remote read fails later.
                Dim sqlcom As SQLiteCommand = conn.CreateCommand
                sqlcom.CommandText = "drop table if exists [Products];"
                sqlcom.ExecuteNonQuery()
                sqlcom.CommandText = "create table if not exists [Products] (" & _
                "ProductID		integer PRIMARY KEY AUTOINCREMENT NOT NULL," & _
                "	BarCode		nvarchar(128) COLLATE NOCASE," & _
                "	UserCode		nvarchar(128) NOT NULL COLLATE NOCASE," & _
                "	ProductName		nvarchar(255) NOT NULL COLLATE NOCASE," & _
                "	PricePurchase		numeric DEFAULT 0," & _
                "	UnitPrice		numeric NOT NULL DEFAULT 0," & _
                "	UnitPrice2		numeric DEFAULT 0," & _
                "	UnitPrice3		numeric DEFAULT 0," & _
                "	UnitPrice4		numeric DEFAULT 0," & _
                "	ProductName2		nvarchar(255) COLLATE NOCASE," & _
                "	ProductName3		nvarchar(255) COLLATE NOCASE," & _
                "	ProductName4		nvarchar(255) COLLATE NOCASE," & _
                "	ProductName5		nvarchar(255) COLLATE NOCASE," & _
                "	QuantityTotal		float DEFAULT 0," & _
                "	Tax		real DEFAULT 0," & _
                "	SupplierID		integer," & _
                "	CategoryID		integer," & _
                "	QuantityPerUnit		integer NOT NULL DEFAULT 1," & _
                "	QuantityPerUnit2nd		integer NOT NULL DEFAULT 1," & _
                "	UnitsInStock		float DEFAULT 0," & _
                "	UnitsOnOrder		float DEFAULT 0," & _
                "	UnitsOnPurchase		float DEFAULT 0," & _
                "	ReorderLevel		float DEFAULT 0," & _
                "	Discontinued		bit DEFAULT 0," & _
                "	Discount		integer DEFAULT 0," & _
                "		Picture		text(1073741823) COLLATE NOCASE," & _
                "	Remark		text(1073741823) COLLATE NOCASE," & _
                "	BigProductID		nvarchar(128) COLLATE NOCASE," & _
                "	Image		blob(2147483647)," & _
                "	PriceFactory		numeric DEFAULT 0," & _
                "	PriceTransport		numeric DEFAULT 0," & _
                "	DtoExipDate		datetime," & _
                "	timestamp		nvarchar(128) COLLATE NOCASE," & _
                "    FOREIGN KEY ([SupplierID])        REFERENCES [Suppliers]([SupplierID]));"

                sqlcom.ExecuteNonQuery()
                sqlcom.CommandText = "create index if not exists ia on Products(BarCode,UserCode,ProductName)"
                sqlcom.ExecuteNonQuery()


                ' An explicit BEGIN keeps all inserts in one transaction. That makes the copy much
                ' faster and lets the catch below roll it back.
                sqlcom.CommandText = "BEGIN"
                sqlcom.ExecuteNonQuery()
                ' A new command object is used for the insert, while the transaction opened by the
                ' previous command stays active on the same connection.
                sqlcom = conn.CreateCommand
                ' Parameters are bound by name, so their Add order below does not need to match
                ' this column list.
                sqlcom.CommandText = "insert into Products(UserCode, BarCode, ProductName,ProductName2, PricePurchase, UnitPrice,UnitPrice2, ProductName3,Discount,Tax,QuantityPerUnit,QuantityPerUnit2nd,Picture,UnitsInStock,CategoryID,SupplierID,timestamp) values(@UserCode,@BarCode,@ProductName,@ProductName2,@PricePurchase,@UnitPrice ,@UnitPrice2,@ProductName3 ,@Discount,@Tax ,@QuantityPerUnit,@QuantityPerUnit2nd ,@Picture,@UnitsInStock ,@CategoryID,@SupplierID,@timestamp)"
                '创建的语句一定要写对
                Dim SqlSelectString As String = "SELECT UserCode, BarCode, ProductName, ProductName2,PricePurchase,UnitPrice,UnitPrice2, ProductName3, MarketingNO,Tax,QuantityPerUnit,QuantityPerUnit2nd,UnitsInStock,Picture,CategoryID, timestamp,Discount,SupplierID FROM   Products"
                Dim myConnection As New SqlClient.SqlConnection(MySettingsConnectionStringReal)
                myConnection.Open()
                Dim myCommand As New SqlCommand(SqlSelectString, myConnection)
                Dim myReader As SqlDataReader = myCommand.ExecuteReader()
                ' Each row's values start from defaults (Tax 0.21, quantities 1, everything else
                ' empty or zero), and only non-null remote columns overwrite them. Columns are
                ' read by position, so the getters depend on the SELECT order above.
                While myReader.Read()
                    Dim UserCode As String = ""
                    Dim BarCode As String = ""
                    Dim ProductName As String = ""
                    Dim ProductName3 As String = ""
                    Dim PricePurchase As Decimal = 0
                    Dim UnitPrice As Decimal = 0
                    Dim UnitPrice2 As Decimal = 0
                    Dim ProductName2 As String = ""
                    Dim Marketing As Integer = 0
                    Dim Tax As Single = 0.21
                    Dim QuantityPerUnit As Integer = 1
                    Dim QuantityPerUnit2nd As Integer = 1
                    Dim UnitsInStock As Double = 0
                    Dim Image As String = ""
                    Dim CategoryID As Integer = 0
                    Dim SupplierID As Integer = 0
                    Dim Timestamp As String = ""
                    Dim Discount As Integer = 0
                    If Not myReader.IsDBNull(0) Then
                        UserCode = myReader.GetString(0)
                    End If
                    If Not myReader.IsDBNull(1) Then
                        BarCode = myReader.GetString(1)
                    End If
                    If Not myReader.IsDBNull(2) Then
                        ProductName = myReader.GetString(2)
                    End If
                    If Not myReader.IsDBNull(3) Then
                        ProductName2 = myReader.GetString(3)
                    End If
                    If Not myReader.IsDBNull(4) Then
                        PricePurchase = myReader.GetDecimal(4)
                    End If

                    If Not myReader.IsDBNull(5) Then
                        UnitPrice = myReader.GetDecimal(5)
                    End If
                    If Not myReader.IsDBNull(6) Then
                        UnitPrice2 = myReader.GetDecimal(6)
                    End If

                    If Not myReader.IsDBNull(7) Then
                        ProductName3 = myReader.GetString(7)
                    End If
                    If Not myReader.IsDBNull(8) Then
                        Marketing = myReader.GetInt32(8)
                    End If
                    If Not myReader.IsDBNull(9) Then
                        Tax = myReader.GetSqlSingle(9)
                    End If
                    If Not myReader.IsDBNull(10) Then
                        QuantityPerUnit = myReader.GetInt32(10)
                    End If
                    If Not myReader.IsDBNull(11) Then
                        QuantityPerUnit2nd = myReader.GetInt32(11)
                    End If

                    If Not myReader.IsDBNull(12) Then
                        UnitsInStock = myReader.GetDouble(12)
                    End If
                    If Not myReader.IsDBNull(13) Then
                        ' Every occurrence of "old" in the picture text is replaced with "xxx"
                        ' before storing. The timestamp read below gets the same replacement.
                        Image = myReader.GetString(13).Replace("old", "xxx")
                    End If
                    If Not myReader.IsDBNull(14) Then
                        CategoryID = myReader.GetInt32(14)
                    End If
                    If Not myReader.IsDBNull(15) Then
                        Timestamp = myReader.GetString(15).Replace("old", "xxx")
                    End If

                    If Not myReader.IsDBNull(16) Then
                        Discount = myReader.GetInt32(16)
                    End If
                    If Not myReader.IsDBNull(17) Then
                        SupplierID = myReader.GetInt32(17)
                    End If

                    ' Parameters are cleared on each row so the same prepared insert can be
                    ' reused. @timestamp is filled from Now.Ticks at insert time.
                    sqlcom.Parameters.Clear()
                    sqlcom.Parameters.Add("@BarCode", DbType.String).Value = BarCode
                    sqlcom.Parameters.Add("@UserCode", DbType.String).Value = UserCode
                    sqlcom.Parameters.Add("@ProductName", DbType.String).Value = ProductName
                    sqlcom.Parameters.Add("@ProductName2", DbType.String).Value = ProductName2
                    sqlcom.Parameters.Add("@PricePurchase", DbType.Double).Value = PricePurchase
                    sqlcom.Parameters.Add("@UnitPrice", DbType.Double).Value = UnitPrice
                    sqlcom.Parameters.Add("@UnitPrice2", DbType.Double).Value = UnitPrice2
                    sqlcom.Parameters.Add("@ProductName3", DbType.String).Value = ProductName3
                    sqlcom.Parameters.Add("@Discount", DbType.Decimal).Value = Discount
                    sqlcom.Parameters.Add("@Tax", DbType.Decimal).Value = Tax
                    sqlcom.Parameters.Add("@QuantityPerUnit", DbType.Int16).Value = QuantityPerUnit
                    sqlcom.Parameters.Add("@QuantityPerUnit2nd", DbType.Int16).Value = QuantityPerUnit2nd
                    sqlcom.Parameters.Add("@SupplierID", DbType.String).Value = SupplierID
                    sqlcom.Parameters.Add("@UnitsInStock", DbType.Double).Value = UnitsInStock
                    sqlcom.Parameters.Add("@CategoryID", DbType.Int16).Value = CategoryID
                    sqlcom.Parameters.Add("@Picture", DbType.String).Value = Image
                    sqlcom.Parameters.Add("@timestamp", DbType.String).Value = Now.Ticks
                    sqlcom.ExecuteNonQuery()
                    Try
                        ' Counts down one per inserted row, so Timer1_Tick shows the rows still
                        ' remaining.
                        sync_count = sync_count - 1
                    Catch ex As Exception

                    End Try
                End While
                myConnection.Close()
                Try
                    Dim ts As TimeSpan = sw.Elapsed
                    Dim elapsedTime As String = String.Format("{0:00}'{1:00}", ts.Minutes, ts.Seconds)
                    ' InvokeRequired is true on this worker thread, so the timer is stopped and
                    ' the finish message is shown through the UI thread before COMMIT runs.
                    If Me.InvokeRequired Then
                        Me.Invoke(New Delegatetimer(AddressOf Me.timer), New Object() {False})

                        publicinfo = elapsedTime & " 备份完成"
                        Me.Invoke(New ShowInfoDelegate(AddressOf Me.show_info), New Object() {publicinfo})
                    End If
                    ' The transaction is committed only here. An exception in this block shows a
                    ' message box but does not roll back.
                    sqlcom.CommandText = "COMMIT"
                    sqlcom.ExecuteNonQuery()
                    sqlcom.Dispose()

                Catch ex As Exception
                    MsgBox("文件不存在或者格式不能识别")
                End Try
            Catch ex As Exception
                ' AutoCommit is False while the BEGIN transaction is still open, so ROLLBACK runs
                ' only when there is something to undo.
                If Not conn.AutoCommit Then
                    Dim rollback As New SQLiteCommand("ROLLBACK", conn)
                    rollback.ExecuteNonQuery()
                End If
                If Me.InvokeRequired Then
                    Me.Invoke(New Delegatetimer(AddressOf Me.timer), New Object() {False})

                    publicinfo = "备份出错:" & ex.Message
                    Me.Invoke(New ShowInfoDelegate(AddressOf Me.show_info), New Object() {publicinfo})
                End If
            End Try

        Catch ex As Exception
            If Me.InvokeRequired Then
                Me.Invoke(New Delegatetimer(AddressOf Me.timer), New Object() {False})
                ' Setting the counter to 10 is the stop value Timer1_Tick checks for.
                sync_count = 10
                publicinfo = "备份出错:" & ex.Message
                Me.Invoke(New ShowInfoDelegate(AddressOf Me.show_info), New Object() {publicinfo})
            End If
        Finally

        End Try
    End Sub

    
    Private Delegate Sub ShowInfoDelegate(ByVal publicinfo As String)
    ''' <summary>
    ''' Writes the message to both the status label and the window title. It must run on the UI
    ''' thread, so worker code calls it through Invoke.
    ''' </summary>
    Private Sub show_info(ByVal publicinfo As String)

        ToolStripStatusLabel_AutoBakInfo.Text = publicinfo
        Me.Text = publicinfo
    End Sub
    ''' <summary>
    ''' Always disables Timer1, whatever value is passed in.
    ''' </summary>
    Private Sub timer(ByVal enable As Boolean)
        Timer1.Enabled = False
    End Sub
    ''' <summary>
    ''' Tests the current form values without closing the dialog. It builds the same compact string
    ''' as OK_Button_Click and passes it to sql().
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If TextBoxServername.TextLength = 0 Then
            Exit Sub
        End If
        Dim name As String = TextBoxServername.Text & IIf(TextBoxDDNSPW.TextLength > 0, "&pw=" & IsEncryptString(TextBoxDDNSPW.Text, 5, True), "")
        constr = name & "," & TextBoxDB.Text & "," & ComboBoxPort.Text & "," & IIf(CheckBoxV14.Checked, "v14", "") & "," & ComboBoxSQLexpress.Text
        If constr.Length > 0 Then
            sql(CheckBoxSQLDDNS1.Checked, constr, False)
        End If
    End Sub
    ''' <summary>
    ''' Runs the connection test, turns the special results "WebF" and "F" into message boxes, and
    ''' on success stores both the compact and the full connection strings and writes them to the
    ''' config table. The save argument is not read.
    ''' </summary>
    Private Sub sql(ByVal DDNS As Boolean, ByVal ip As String, ByVal save As Boolean)
        Dim sqlconstr_append As String = exp_sql_ConnectionString(DDNS, ip)
        Select Case sqlconstr_append
            Case "WebF"
                sqlconstr_append = "DDNS服务器无法连接，请稍候再试。"
                MsgBox(sqlconstr_append, MsgBoxStyle.Information, "DDNS网络故障")
                publicinfo = sqlconstr_append
            Case "F"
                sqlconstr_append = "DDNS授权失败，请联系管理员"
                MsgBox(sqlconstr_append, MsgBoxStyle.Information, "DDNS授权失败")
                publicinfo = sqlconstr_append
            Case Else
                Try

                    ' A result counts as success when it does not contain the "连接错误" marker.
                    If sqlconstr_append.IndexOf("连接错误") = -1 Then
                        MySettingsConnectionString = ip
                        MySettingsConnectionStringReal = sqlconstr_append
                        publicinfo = "成功连接"
                        Application.DoEvents()
                        ' Single quotes are doubled so the compact string fits inside the SQL
                        ' literal. The ddns row receives the Boolean as "True" or "False", which
                        ' Load converts back.
                        SQLite_quiry("update config  set value ='" & ip.Replace("'", "''") & "'  where name='ConnectionString'")
                        SQLite_quiry("update config  set value ='" & CheckBoxSQLDDNS1.Checked & "'  where name='ddns'")
                    Else
                        publicinfo = sqlconstr_append
                        MsgBox(sqlconstr_append, MsgBoxStyle.Information, "出错")
                    End If
                Catch ex As Exception
                    publicinfo = sqlconstr_append
                    MsgBox(sqlconstr_append, MsgBoxStyle.Information, "出错")
                End Try
        End Select
        ' sql() is called from the UI thread by Load and the buttons, so show_info usually runs
        ' directly.
        If Me.InvokeRequired Then
            Me.Invoke(New ShowInfoDelegate(AddressOf Me.show_info), New Object() {publicinfo})
        Else
            show_info(publicinfo)
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Starts the copy. If no connection has been proven yet, it tests one first so
    ''' MySettingsConnectionStringReal is set. Then it enables the progress timer and runs
    ''' SyncProducts on a new thread, leaving the UI responsive.
    ''' </summary>
    Private Sub ButtonBAK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBAK.Click
        Try
            If TextBoxServername.TextLength = 0 Then
                Me.Invoke(New Delegatetimer(AddressOf Me.timer), New Object() {False})
                publicinfo = "请先测试连接"
                Me.Invoke(New ShowInfoDelegate(AddressOf Me.show_info), New Object() {publicinfo})
                Exit Sub
            End If
            ' If the test fails, MySettingsConnectionStringReal stays empty and SyncProducts
            ' reports the failure through its own error path.
            If MySettingsConnectionStringReal.Length = 0 Then
                Dim name As String = TextBoxServername.Text & IIf(TextBoxDDNSPW.TextLength > 0, "&pw=" & IsEncryptString(TextBoxDDNSPW.Text, 5, True), "")
                constr = name & "," & TextBoxDB.Text & "," & ComboBoxPort.Text & "," & IIf(CheckBoxV14.Checked, "v14", "") & "," & ComboBoxSQLexpress.Text
                sql(CheckBoxSQLDDNS1.Checked, constr, False)
            End If
            ' Timer1 is enabled before the thread starts, and SyncProducts or timer() disables it
            ' again.
            Timer1.Enabled = True
            Dim sync As New Thread(AddressOf SyncProducts)
            ' C# 的委托写法为 ThreadStart(SyncProducts)
            sync.Start()

        Catch ex As Exception
        End Try
    End Sub
   
    ''' <summary>
    ''' Shows elapsed time since SyncProducts started, the remaining-row counter and available
    ''' memory, for example "01'05 保存数据： 1234:512 MB".
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim ts As TimeSpan = sw.Elapsed
        Dim elapsedTime As String = String.Format("{0:00}'{1:00}", ts.Minutes, ts.Seconds)
        publicinfo = elapsedTime & " 保存数据： " & sync_count & NowMemory()
        If Me.InvokeRequired Then
            Me.Invoke(New ShowInfoDelegate(AddressOf Me.show_info), New Object() {publicinfo})
        Else
            show_info(publicinfo)
        End If
        ' 10 is the value SyncProducts writes on its outer failure path, and it stops the progress
        ' display.
        If sync_count = 10 Then
            Timer1.Enabled = False
        End If
    End Sub
End Class
