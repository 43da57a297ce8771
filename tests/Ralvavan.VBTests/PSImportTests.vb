Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Gui.Wizard
Imports PSImport

<CollectionDefinition("PSImport detaches", DisableParallelization:=True)>
Public Class PSImportCollection
End Class

' PSImport.exe, the import wizard, driven page by page through its own Next handlers. The server
' search uses the SQL Server stand-in on (local) (test.sh starts it); the other jobs run their own stand-in
' on another port with users and pcsec<UserID> databases, since they kill sessions and detach databases.
' Message boxes are answered by a timer that runs inside their modal loop.
<Collection("PSImport detaches")>
Public Class PSImportTests

    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Private Shared Function NewDir(ByVal name As String) As String
        ' Lower case: the import lower-cases the whole target path of the copied files.
        Dim d As String = Path.Combine(Path.GetTempPath(), name & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ' Starts a stand-in on the port with PCSecretary, users ann (1), bob (2), cy (3) and the databases
    ' pcsec1 and pcsec2 holding one note each; returns the open connection (the server's first session).
    Private Shared Function StartServer(ByVal port As Integer, ByVal data As String, ByRef server As Process, Optional ByVal fill As Boolean = True) As SqlConnection
        server = SqlStandIn.Start(port, data)
        Dim c As SqlConnection = SqlStandIn.Open(port)
        If fill Then
            AddUsers(c)
            For Each u As String In New String() {"1 ann", "2 bob"}
                Exec(c, "CREATE DATABASE pcsec" & u.Split(" "c)(0))
                Exec(c, "use pcsec" & u.Split(" "c)(0) & "; CREATE TABLE Notes (Txt nvarchar(50)); INSERT INTO Notes VALUES ('" & u.Split(" "c)(1) & "')")
            Next
        End If
        Return c
    End Function

    Private Shared Sub AddUsers(ByVal c As SqlConnection)
        For Each u As String In New String() {"ann", "bob", "cy"}
            Exec(c, "use PCSecretary; INSERT INTO UserTable (Email, FirstName) VALUES ('" & u & "@example.org', '" & u & "')")
        Next
    End Sub

    Private Shared Function Exec(ByVal c As SqlConnection, ByVal sql As String) As Object
        Return New SqlCommand(sql, c).ExecuteScalar()
    End Function

    ' The note in the user's database, read without staying in it.
    Private Shared Function Note(ByVal c As SqlConnection, ByVal db As String) As Object
        Note = Exec(c, "use " & db & "; SELECT Txt FROM Notes")
        Exec(c, "use master")
    End Function

    Private Shared Function [Get](Of T)(ByVal f As FormMain, ByVal name As String) As T
        Return CType(GetType(FormMain).GetProperty(name, Any).GetValue(f, Nothing), T)
    End Function

    ' Runs the page's CloseFromNext as the wizard does (e.Page = the next page), answering each message
    ' box with answer(text) ("OK" when none); returns the page the wizard goes to and the texts shown.
    Private Shared Function [Next](ByVal f As FormMain, ByVal page As String, ByVal nextPage As String, ByVal shown As List(Of String), Optional ByVal answer As String = "OK") As String
        Dim e As New PageEventArgs([Get](Of WizardPage)(f, nextPage))
        Answering(shown, answer, Sub() Call GetType(FormMain).GetMethod(page & "_CloseFromNext", Any).Invoke(f, New Object() {Nothing, e}))
        Return e.Page.Name
    End Function

    Private Shared Sub Answering(ByVal shown As List(Of String), ByVal answer As String, ByVal act As Action)
        Dim timer As New Timer()
        timer.Interval = 50
        AddHandler timer.Tick, Sub()
                                   For Each d As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If d.GetType().Name <> "MessageBoxForm" OrElse Not d.Visible Then Continue For
                                       shown.Add(CStr(d.GetType().GetField("msgbox_text", Any).GetValue(d)))
                                       d.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = answer).PerformClick()
                                   Next
                               End Sub
        timer.Start()
        Try
            act()
        Finally
            timer.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SearchListsBothLocalServersWhenTheyHoldAPcsecDatabase()
        ' The stand-in on (local) always holds PCSecretary, whose file PCSecretary.mdf counts as a pcsec one.
        Using f As New FormMain()
            GetType(FormMain).GetMethod("Button1_Click", Any).Invoke(f, New Object() {Nothing, EventArgs.Empty})
            Dim combo As ComboBox = [Get](Of ComboBox)(f, "ComboBox1")
            Assert.Equal(New Object() {"(local)", "(local)\SQLExpress"}, combo.Items.Cast(Of Object)().ToArray())
            Assert.Equal("(local)", combo.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectListsTheUsersThatHaveADatabaseAndStaysOnEachRefusal()
        Dim server As Process = Nothing
        Dim c As SqlConnection = StartServer(14334, NewDir("psimpc"), server, False)
        Try
            Using f As New FormMain()
                Dim shown As New List(Of String)
                [Get](Of ComboBox)(f, "ComboBox1").Text = ""
                Assert.Equal("wpConnect", [Next](f, "wpConnect", "wpEnum", shown))
                [Get](Of ComboBox)(f, "ComboBox1").Text = "127.0.0.1,14334"
                Assert.Equal("wpConnect", [Next](f, "wpConnect", "wpEnum", shown))
                AddUsers(c)
                Assert.Equal("wpConnect", [Next](f, "wpConnect", "wpEnum", shown))
                Assert.Equal(New String() {"wpConnect_CloseFromNext: Please fill SQL server name!", "wpConnect_CloseFromNext: Can't find any user account!",
                                           "wpConnect_CloseFromNext: Can't find any RALVAVAN user database!"}, shown.ToArray())

                Exec(c, "CREATE DATABASE pcsec3")
                Exec(c, "CREATE DATABASE pcsec9")
                Assert.Equal("wpEnum", [Next](f, "wpConnect", "wpEnum", shown))
                Assert.Equal(3, shown.Count)
                Dim rows = [Get](Of ListView)(f, "ListView1").Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & " " & i.SubItems(1).Text & " " & i.Selected)
                Assert.Equal(New String() {"3 cy@example.org True"}, rows.ToArray())
            End Using
        Finally
            server.Kill()
            c.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub BackupDetachesCopiesIntoADatedFolderAndReattachesTheChosenUsersDatabase()
        Dim server As Process = Nothing, data As String = NewDir("psimpb"), bk As String = NewDir("psimpbk")
        ' c is the server's first session and stays in pcsec1: the session the backup has to end.
        Dim c As SqlConnection = StartServer(14335, data, server)
        Exec(c, "use pcsec1")
        Try
            Using f As New FormMain()
                Dim shown As New List(Of String)
                [Get](Of ComboBox)(f, "ComboBox1").Text = "127.0.0.1,14335"
                Assert.Equal("wpEnum", [Next](f, "wpConnect", "wpEnum", shown))
                [Get](Of TextBox)(f, "TextBox4").Text = Path.Combine(bk, "missing")
                Assert.Equal("wpEnum", [Next](f, "wpEnum", "wpBrowse", shown))
                Assert.Equal(New String() {"wpBrowse_CloseFromNext: Backup folder " & Path.Combine(bk, "missing") & " doesn't exists"}, shown.ToArray())

                [Get](Of TextBox)(f, "TextBox4").Text = bk
                Assert.Equal("wpBrowse", [Next](f, "wpEnum", "wpBrowse", shown))
                Assert.Equal(1, shown.Count)
                Dim copies As String = Path.Combine(bk, "pcsec1" & Now.ToString("_yyyy_MM_dd", Globalization.CultureInfo.InvariantCulture))
                For Each file As String In New String() {"pcsec1.mdf", "pcsec1_log.ldf"}
                    Assert.Equal(IO.File.ReadAllBytes(Path.Combine(data, file)), IO.File.ReadAllBytes(Path.Combine(copies, file)))
                Next

                ' back on the page, a backup whose dated folder can't be made: the database is attached again,
                ' and the earlier backup doesn't make this one a success
                Directory.Delete(copies, True)
                IO.File.WriteAllText(copies, "")
                Assert.Equal("wpEnum", [Next](f, "wpEnum", "wpBrowse", shown))
                Assert.StartsWith("wpEnum_CloseFromNext: Couldn't backup RALVAVAN user database", shown.Last())
            End Using
            Assert.ThrowsAny(Of Exception)(Sub() Exec(c, "select 1"))
            Using c2 As New SqlConnection(c.ConnectionString)
                c2.Open()
                Assert.Equal("ann", Note(c2, "pcsec1"))
            End Using
        Finally
            server.Kill()
            c.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ImportReplacesTheUsersFilesRenamedToItsIdAndAttachesThemAfterTheQuestion()
        Dim server As Process = Nothing, data As String = NewDir("psimpi"), saved As String = NewDir("psimpsv")
        Dim c As SqlConnection = StartServer(14336, data, server)
        Try
            ' Saved files of user 2 under other names than user 1's database files.
            Exec(c, "use master; exec sp_detach_db @dbname='pcsec2'")
            IO.File.Copy(Path.Combine(data, "pcsec2.mdf"), Path.Combine(saved, "pcsec2_data.mdf"))
            IO.File.Copy(Path.Combine(data, "pcsec2_log.ldf"), Path.Combine(saved, "pcsec2_log.ldf"))
            Exec(c, "exec sp_attach_db @dbname='pcsec2', @filename1='" & Path.Combine(data, "pcsec2.mdf") & "'")
            Using f As New FormMain()
                Dim shown As New List(Of String)
                [Get](Of ComboBox)(f, "ComboBox1").Text = "127.0.0.1,14336"
                Assert.Equal("wpEnum", [Next](f, "wpConnect", "wpEnum", shown))
                [Get](Of CheckBox)(f, "CheckBox1").Checked = False
                Assert.Equal("wpBrowse", [Next](f, "wpEnum", "wpBrowse", shown))
                [Get](Of TextBox)(f, "TextBox2").Text = saved
                Assert.Equal("wpBrowse", [Next](f, "wpBrowse", "wpFinish", shown, "No"))
                Assert.Equal("ann", Note(c, "pcsec1"))

                Assert.Equal("wpFinish", [Next](f, "wpBrowse", "wpFinish", shown, "Yes"))
                Assert.Equal(New String() {"Do you import database with another UserId = 1?", "Do you import database with another UserId = 1?"}, shown.ToArray())
                Assert.Equal("Successfully imported database pcsec1" & vbCrLf & "Imported database id 2 changed to 1", [Get](Of TextBox)(f, "TextBox3").Text)
            End Using
            Assert.Equal("bob", Note(c, "pcsec1"))
            Assert.Equal("bob", Note(c, "pcsec2"))
        Finally
            server.Kill()
            c.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ImportRefusesTooFewFilesSeveralIdsAndWrongNumbers()
        Dim shown As New List(Of String)
        Using f As New FormMain()
            For Each files As String In New String() {"pcsec2.mdf", "pcsec2.mdf pcsec3_log.ldf", "pcsecab.mdf pcsecab_log.ldf"}
                Dim dir As String = NewDir("psimpw")
                For Each file As String In files.Split(" "c)
                    IO.File.WriteAllText(Path.Combine(dir, file), "")
                Next
                [Get](Of TextBox)(f, "TextBox2").Text = dir
                Assert.Equal("wpBrowse", [Next](f, "wpBrowse", "wpFinish", shown))
            Next
        End Using
        ' The file named in a message is whichever the folder lists first.
        Assert.Equal(New String() {"wpBrowse_CloseFromNext: Not enough files(1) for backup RALVAVAN database!",
                                   "wpBrowse_CloseFromNext: Wrong backup RALVAVAN database name (several Id)!",
                                   "wpBrowse_CloseFromNext: Wrong backup RALVAVAN database file name (number)!"},
                     shown.Select(Function(m) m.Split(ControlChars.Cr)(0)).ToArray())
    End Sub

End Class
