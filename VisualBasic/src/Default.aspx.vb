Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the whole page on every request from session state and the query string. When
    ''' Session("identy") is "Yes", it loads the user's rights from login9 and login10 and picks the
    ''' organisation and its numbering settings from rekv. For the selected document kind it either
    ''' shows the card and file buttons whose ids are in session, or, when the URL carries "id=",
    ''' "if=", "ip=" or "ig=", checks access, stores the id and redirects to the bare page. It then
    ''' sets the grids' SELECT text and sort column and binds the visible grid. Otherwise it shows
    ''' the login panels.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim uschet As String
        Dim baas As Decimal

        Dim jura As String
        Dim ser As String
        Dim jura0 As String
        Dim pred1 As String = ""
        Dim pred2 As String = ""
        Dim pred3 As String = ""
        Dim pos1 As String = ""
        Dim pos2 As String = ""
        Dim pos3 As String = ""
        ' Stays "не задан" when login9 has no row for the user. In that case this placeholder is
        ' what gets passed as the [key] in the second login9 query below.
        Dim parent As String = "не задан"
        ' viv and IspolYes start True and keep that value when login9 has no row for the user. An
        ' unknown user therefore goes through the access checks and the person-filtered grid
        ' queries, not the unchecked viv = False branches.
        viv = True
        IspolYes = True
        Dim ispolnik As Decimal

        ' baas defaults to 1 and is written to Session("baas") before the login test, so even a
        ' visitor who is not logged in leaves Session("baas") at 1. The usebases and rekv queries
        ' below may overwrite it, and the last one that finds a row decides the value.
        baas = 1
        ispolnik = 0
        Dim isxod As Boolean = False
        Dim vnutr As Boolean = False
        Dim vhodyash As Boolean = False
        vers.Text = "Регистрация документов организации версия MS SQL (Web клиент)"

        Session("baas") = baas
        ' Session values are Objects compared late-bound. A missing "identy" key compares as an
        ' empty string rather than raising an error, so such a request goes to the logged-out
        ' branch at the end of the method.
        If Session("identy") = "Yes" Then
            Page.Title = "Пользователь " + Session("usverr")
            ' Copies the login name and its number to "uus" and "uusnom". The logged-out branch
            ' writes "не задан" into Session("uus"), so that key holds a real name only while
            ' someone is logged in.
            Session("uus") = Session("usverr")
            Session("uusnom") = Session("usverrnom")

            ' Panel1 and Panel10 are the panels the logged-out branch shows, and Panel2 the
            ' working area. The Else branch at the end reverses exactly these three settings.
            Panel1.Visible = False
            Panel10.Visible = False
            Panel2.Visible = True

            ' One connection serves every query until its Close below: login9, login10 and rekv
            ' are read in turn, and each reader is closed before the next command runs. Without
            ' MARS in the connection string, a SqlConnection allows only one open reader at a
            ' time. The Finally is empty and there is no Catch, so a database error leaves
            ' Page_Load with the exception while Using still disposes the connection.
            Using connection As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))

                Dim command As SqlClient.SqlCommand
                Dim reader As SqlClient.SqlDataReader
                Dim connection0 As SqlClient.SqlConnection
                Dim command0 As SqlClient.SqlCommand
                Dim reader0 As SqlClient.SqlDataReader

                Try
                    ' Looks up the logged-in user's row by its text column through a parameter.
                    ' Columns are read by position, so the SELECT list order (parent, viv, usv,
                    ' ispolyes, nono) must stay in step with the Get calls below.
                    command = New SqlClient.SqlCommand("SELECT parent, viv, usv, ispolyes, nono FROM login9 where text = @text;", connection)
                    ' Session("usverr") holds the login name. When the conversion yields Nothing,
                    ' the two-argument If binds an empty string instead.
                    command.Parameters.AddWithValue("@text", If(CStr(Session("usverr")), ""))
                    connection.Open()
                    reader = command.ExecuteReader()
                    ' Each matching row overwrites the same variables and session keys, so with
                    ' duplicate login9 rows for one name the last row read wins. GetString,
                    ' GetBoolean and GetDecimal need text, bit and numeric columns, and each
                    ' throws when the value is NULL.
                    If reader.HasRows Then
                        While reader.Read()
                            ' Console output goes to the process console, not to the HTTP
                            ' response. This WriteLine and the many like it further down leave the
                            ' page unchanged.
                            Console.WriteLine(reader.GetString(0) & vbTab & reader.GetBoolean(1) & vbTab & reader.GetDecimal(2) & vbTab & reader.GetBoolean(3) & vbTab & reader.GetDecimal(4))
                            ' parent is also kept in Session("aab"), and viv and ispolyes in
                            ' "vivas" and "vivasisp", where later requests can read them. nono is
                            ' a page member, not a local, and the usebases query next builds its
                            ' filter from it.
                            Session("aab") = reader.GetString(0)
                            parent = reader.GetString(0)
                            viv = reader.GetBoolean(1)
                            ispolnik = reader.GetDecimal(2)
                            IspolYes = reader.GetBoolean(3)
                            nono = reader.GetDecimal(4)
                            Session("vivas") = reader.GetBoolean(1)
                            Session("vivasisp") = reader.GetBoolean(3)
                        End While
                    Else
                        ' With no row, parent, viv, IspolYes and ispolnik keep their defaults, and
                        ' nono keeps the value it already held.
                        Console.WriteLine("No rows found.")
                    End If
                    reader.Close()
                    '''''''''''''''''''''''''''
                    connection0 = New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                    ' A second, separate connection runs the usebases lookup. Its Finally disposes
                    ' it whether or not the query throws, and any exception still propagates since
                    ' there is no Catch. The command text embeds nono: Str adds a leading space
                    ' for a non-negative number and Trim drops it, so nono = 7 gives "... vib=1
                    ' and nono=7". The nn column of each matching row replaces baas, the last row
                    ' read winning.
                    Try
                        ' Create new SqlCommand object.
                        command0 = New SqlClient.SqlCommand("SELECT nono, naim, vib, nn FROM usebases WHERE vib=1 and nono=" & Trim(Str(nono)), connection0)
                        ' Open connection.
                        connection0.Open()
                        ' 1. Get an instance of the SqlDataReader using ExecuteReader.
                        reader0 = command0.ExecuteReader()
                        ' 2. Print out read values of each row.
                        If reader0.HasRows Then
                            While reader0.Read()
                                Console.WriteLine(reader0.GetDecimal(0) & vbTab & reader0.GetString(1) & vbTab & reader0.GetBoolean(2) & vbTab & reader0.GetDecimal(3))
                                ' Column 3 is nn. When no row with vib = 1 matches, baas keeps the
                                ' default 1 and Session("baas") is not touched here.
                                baas = reader0.GetDecimal(3)
                                Session("baas") = baas
                            End While
                        End If
                        reader0.Close()
                        connection0.Close()

                    Finally
                        If Not (connection0 Is Nothing) Then
                            connection0.Dispose()
                        End If
                    End Try
                    ''''''''''''''''''''
                    command = New SqlClient.SqlCommand("SELECT text, parent FROM login9 where [key] = @key and parent = '0_' ;", connection)
                    command.Parameters.AddWithValue("@key", parent)
                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            Console.WriteLine(reader.GetString(0) + vbTab + reader.GetString(1))
                            Session("aad") = Trim(reader.GetString(0))
                        End While
                    Else
                        Console.WriteLine("No rows found.")
                    End If
                    reader.Close()

                    '''''''''''''''''''''''''''''''''''
                    command = New SqlClient.SqlCommand("SELECT text, kl FROM login10 where usv = " & Str(ispolnik) & " and text='Входящая корреспонденция' ;", connection)
                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            Console.WriteLine(reader.GetString(0) & vbTab & reader.GetBoolean(1))
                            vhodyash = reader.GetBoolean(1)
                        End While
                    Else
                        Console.WriteLine("No rows found.")
                    End If
                    reader.Close()

                    ' Same lookup for the outgoing kind. Its flag decides whether "Исходящие"
                    ' stays in DropDownList1.
                    command = New SqlClient.SqlCommand("SELECT text, kl FROM login10 where usv = " & Str(ispolnik) & " and text='Исходящая корреспонденция' ;", connection)
                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            Console.WriteLine(reader.GetString(0) & vbTab & reader.GetBoolean(1))
                            isxod = reader.GetBoolean(1)
                        End While
                    Else
                        Console.WriteLine("No rows found.")
                    End If
                    reader.Close()

                    ' Same lookup for the internal kind. Its flag decides whether "Внутренние"
                    ' stays in DropDownList1.
                    command = New SqlClient.SqlCommand("SELECT text, kl FROM login10 where usv = " & Str(ispolnik) & " and text='Внутренние документы' ;", connection)
                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            Console.WriteLine(reader.GetString(0) & vbTab & reader.GetBoolean(1))
                            vnutr = reader.GetBoolean(1)
                        End While
                    Else
                        Console.WriteLine("No rows found.")
                    End If
                    reader.Close()

                    ' Each kind whose flag is not True is removed from DropDownList1, so its list,
                    ' card and link handling below can no longer be reached. Removing an item that
                    ' is not in the list does nothing. If all three go, SelectedValue becomes "",
                    ' and the block near the end clears Session("nini").
                    If vhodyash = False Then DropDownList1.Items.Remove("Входящие")
                    If isxod = False Then DropDownList1.Items.Remove("Исходящие")
                    If vnutr = False Then DropDownList1.Items.Remove("Внутренние")
                    '''''''''''''''''''''''''''''''''''''''''''''''''''
                    jura = Session("orgaa")

                    ' DropDownList2 is preselected only on the first GET; on postbacks the user's
                    ' choice is kept. Trim turns a missing name into "", so Len is 0, and
                    ' one-character names are skipped as well.
                    If IsPostBack = False Then
                        If Len(Trim(jura)) > 1 Then
                            DropDownList2.SelectedValue = jura
                        End If

                    End If
                    '''''''''''''''''''''''''''''''''''''

                    If Session("babba") <> 1 Then

                        ' The rekv scan below runs only while Session("babba") is not 1, and a
                        ' missing key counts as 0. Within that, it runs only when rekv has no row
                        ' with nn = 1: cellj records the result, 1 meaning no such row.
                        Dim cellj As Decimal
                        cellj = 0
                        command = New SqlClient.SqlCommand("SELECT nn,pre1,pre2,pre3,pos1,pos2,pos3 FROM rekv where nn=1 ;", connection)
                        reader = command.ExecuteReader()
                        If reader.HasRows Then
                            cellj = 0
                        Else
                            cellj = 1
                        End If
                        reader.Close()

                        ' Rows arrive in descending nn, so baas ends at the smallest nn: for rows
                        ' 4, 3 and 2 it is set to 4, then 3, then 2. With an empty rekv, baas and
                        ' Session("baas") become 0.
                        If cellj = 1 Then
                            command = New SqlClient.SqlCommand("SELECT nn,pre1,pre2,pre3,pos1,pos2,pos3,naim FROM rekv ORDER BY nn DESC;", connection)

                            reader = command.ExecuteReader()
                            If reader.HasRows Then
                                While reader.Read()
                                    Console.WriteLine(reader.GetDecimal(0) & vbTab & reader.GetString(1) & vbTab & reader.GetString(2) & vbTab & reader.GetString(3) & vbTab & reader.GetString(4) & vbTab & reader.GetString(5) & vbTab & reader.GetString(6) & vbTab & reader.GetString(7))
                                    baas = reader.GetDecimal(0)
                                    Session("baas") = baas
                                    ' On the first GET, every row whose naim is longer than one
                                    ' character selects itself in DropDownList2, so the last such
                                    ' row stays selected. Setting Session("babba") to 1 stops this
                                    ' scan on later requests; it is set only when such a row is
                                    ' met.
                                    If IsPostBack = False Then
                                        If Len(Trim(reader.GetString(7))) > 1 Then
                                            DropDownList2.SelectedValue = reader.GetString(7)
                                            Session("babba") = 1
                                            Session("orgaa") = reader.GetString(7)
                                        End If

                                    End If
                                End While
                            Else
                                baas = 0
                                Session("baas") = 0
                            End If
                            reader.Close()
                            cellj = 0
                        End If
                    End If
                    '''''''''''''''''''''''''''''''''''''''''

                    command = New SqlClient.SqlCommand("SELECT nn,pre1,pre2,pre3,pos1,pos2,pos3 FROM rekv where naim=@naim;", connection)
                    ' The organisation selected in DropDownList2 picks its rekv row. Its nn
                    ' becomes baas, and pre1..pre3 and pos1..pos3 are kept to choose each grid's
                    ' sort column at the end. Without a match, the earlier baas and the empty pred
                    ' and pos values remain.
                    command.Parameters.AddWithValue("@naim", Trim(DropDownList2.SelectedValue))

                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            Console.WriteLine(reader.GetDecimal(0) & vbTab & reader.GetString(1) & vbTab & reader.GetString(2) & vbTab & reader.GetString(3) & vbTab & reader.GetString(4) & vbTab & reader.GetString(5) & vbTab & reader.GetString(6))
                            Session("baas") = reader.GetDecimal(0)
                            baas = reader.GetDecimal(0)

                            pred1 = reader.GetString(1)
                            pred2 = reader.GetString(2)
                            pred3 = reader.GetString(3)
                            pos1 = reader.GetString(4)
                            pos2 = reader.GetString(5)
                            pos3 = reader.GetString(6)
                        End While
                    Else
                        Console.WriteLine("No rows found.")

                    End If
                    reader.Close()

                    ''''''''''''''''''''''''''''''
                    command = New SqlClient.SqlCommand("SELECT nn,pre1,pre2,pre3,pos1,pos2,pos3 FROM rekv where naim=@naim;", connection)
                    ' Repeats the lookup with jura, the name read from Session("orgaa"). Because
                    ' it runs second, a match here overrides the values taken from DropDownList2's
                    ' selection. When both names are equal, the same row is simply read twice.
                    command.Parameters.AddWithValue("@naim", Trim(jura))

                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            Console.WriteLine(reader.GetDecimal(0) & vbTab & reader.GetString(1) & vbTab & reader.GetString(2) & vbTab & reader.GetString(3) & vbTab & reader.GetString(4) & vbTab & reader.GetString(5) & vbTab & reader.GetString(6))
                            Session("baas") = reader.GetDecimal(0)
                            baas = reader.GetDecimal(0)

                            pred1 = reader.GetString(1)
                            pred2 = reader.GetString(2)
                            pred3 = reader.GetString(3)
                            pos1 = reader.GetString(4)
                            pos2 = reader.GetString(5)
                            pos3 = reader.GetString(6)
                        End While
                    Else
                        Console.WriteLine("No rows found.")

                    End If
                    reader.Close()
                    connection.Close()

                Finally
                End Try

            End Using

            Dim url As String
            Dim instrPos As Integer
            Dim ChisloModif As String
            Dim ChastModif As String
            ' The id to open arrives as the text after the last '=' in the absolute URL. For
            ' ".../Default.aspx?id=42", InStrRev returns that '=' position, ChisloModif becomes
            ' "42" and ChastModif below becomes "id=". With no '=' at all, instrPos is 0,
            ' ChisloModif is the whole URL and ChastModif is "", so none of the id branches apply.
            url = Request.Url.AbsoluteUri

            instrPos = InStrRev(url, "=")
            ChisloModif = Right(url, Len(url) - instrPos)
            ' The replacements strip quote marks, guillemets, "--", "%", "*", "+" and the listed
            ' SQL words from the value, in the order written. Replace compares case-sensitively
            ' here, so only the exact spellings shown are removed. A plain number such as "42"
            ' passes through unchanged.
            ChisloModif = Replace(ChisloModif, "'", "")
            ChisloModif = Replace(ChisloModif, "»", "")
            ChisloModif = Replace(ChisloModif, "«", "")
            ChisloModif = Replace(ChisloModif, "--", "")
            ChisloModif = Replace(ChisloModif, "%", "")
            ChisloModif = Replace(ChisloModif, "*", "")
            ChisloModif = Replace(ChisloModif, "+", "")
            ChisloModif = Replace(ChisloModif, "from", "")
            ChisloModif = Replace(ChisloModif, "FROM", "")
            ChisloModif = Replace(ChisloModif, "or", "")
            ChisloModif = Replace(ChisloModif, "OR", "")
            ChisloModif = Replace(ChisloModif, "and", "")
            ChisloModif = Replace(ChisloModif, "AND", "")
            ChisloModif = Replace(ChisloModif, "select", "")
            ChisloModif = Replace(ChisloModif, "SELECT", "")
            ChisloModif = Replace(ChisloModif, "union", "")
            ChisloModif = Replace(ChisloModif, "UNION", "")
            ChisloModif = Replace(ChisloModif, "where", "")
            ChisloModif = Replace(ChisloModif, "WHERE", "")
            ChisloModif = Replace(ChisloModif, "update", "")
            ChisloModif = Replace(ChisloModif, "UPDATE", "")
            ChisloModif = Replace(ChisloModif, "drop", "")
            ChisloModif = Replace(ChisloModif, "DROP", "")
            ChisloModif = Replace(ChisloModif, "table", "")
            ChisloModif = Replace(ChisloModif, "TABLE", "")

            ' The three characters ending at the '=' name the link type: "id=" opens a document
            ' card, while "if=", "ip=" and "ig=" point into the three file tables of each kind.
            ' Any other parameter name matches none of the four branches below.
            ChastModif = Microsoft.VisualBasic.Right(Left(url, instrPos), 3)

            ' Session("jura0") holds a document kind stored on an earlier request. On the first
            ' GET it restores DropDownList1, but only when it is one of the three known values.
            jura0 = Session("jura0")

            If Not IsPostBack Then

                If jura0 = "Входящие" Or jura0 = "Исходящие" Or jura0 = "Внутренние" Then
                    DropDownList1.SelectedValue = jura0
                End If

            Else

                ' On a postback where DropDownList1's kind differs from the stored one, the id
                ' named by the current URL's parameter is reset to 0. That keeps the linked id
                ' from being looked up in the newly selected kind's tables. The empty Then branch
                ' means nothing happens when the kind is unchanged.
                If jura0 = DropDownList1.SelectedValue Then
                Else
                    If jura0 = "Входящие" Or jura0 = "Исходящие" Or jura0 = "Внутренние" Then
                        If ChastModif = "id=" Then Session("nini") = 0
                        If ChastModif = "if=" Then Session("nfnf") = 0
                        If ChastModif = "ip=" Then Session("nfnfp") = 0
                        If ChastModif = "ig=" Then Session("nfnfg") = 0
                    End If
                End If
            End If

            ' Incoming kind. Each positive id in Session "nfnf", "nfnfp" and "nfnfg" shows one
            ' file button. A missing key compares as 0, so its button is hidden.
            If DropDownList1.SelectedValue = "Входящие" Then

                ' A positive nfnf is a dopn in fotvx, and the path in put becomes the button text
                ' after "Открыть файл ". OpenFile strips that same prefix to get the path back, so
                ' the two must stay identical. With several rows the last one read is shown; with
                ' none, the button shows the bare prefix.
                If Session("nfnf") > 0 Then

                    Dim Otvet As String
                    Otvet = ""
                    Using connection1 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim command1 As SqlClient.SqlCommand
                        Dim reader1 As SqlClient.SqlDataReader
                        Try

                            ' Str turns the stored number into text with a leading space, so 15
                            ' becomes " 15", which the SQL parser ignores.
                            command1 = New SqlClient.SqlCommand("SELECT put FROM fotvx where dopn = " & Str(Session("nfnf")) & ";", connection1)

                            connection1.Open()

                            reader1 = command1.ExecuteReader()

                            If reader1.HasRows Then
                                While reader1.Read()
                                    Otvet = reader1.GetString(0)

                                End While
                            Else
                                Console.WriteLine("No records returned.")
                            End If

                            reader1.Close()
                            connection1.Close()

                        Finally
                        End Try

                    End Using
                    Button8.Text = "Открыть файл " + Trim(Otvet)
                    Button8.Visible = True
                    Me.SetFocus(Button8)
                Else

                    Button8.Visible = False

                End If

                ' Same pattern for nfnfp: the id is a nono in vxpril, and its pdf path goes onto
                ' Button3.
                If Session("nfnfp") > 0 Then

                    Dim Otvet As String
                    Otvet = ""
                    Using connection2 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim command2 As SqlClient.SqlCommand
                        Dim reader2 As SqlClient.SqlDataReader
                        Try

                            command2 = New SqlClient.SqlCommand("SELECT pdf FROM vxpril where nono = " & Str(Session("nfnfp")) & ";", connection2)

                            connection2.Open()

                            reader2 = command2.ExecuteReader()

                            If reader2.HasRows Then
                                While reader2.Read()
                                    Otvet = reader2.GetString(0)

                                End While
                            Else
                                Console.WriteLine("No records returned.")
                            End If

                            reader2.Close()
                            connection2.Close()

                        Finally
                        End Try

                    End Using
                    Button3.Text = "Открыть файл " + Trim(Otvet)
                    Button3.Visible = True

                    Me.SetFocus(Button3)
                Else

                    Button3.Visible = False

                End If

                ' Same pattern for nfnfg: the id is a dopn in avxof, and its foto1 path goes onto
                ' Button5.
                If Session("nfnfg") > 0 Then

                    Dim Otvet As String
                    Otvet = ""
                    Using connection3 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim command3 As SqlClient.SqlCommand
                        Dim reader3 As SqlClient.SqlDataReader
                        Try

                            command3 = New SqlClient.SqlCommand("SELECT foto1 FROM avxof where dopn = " & Str(Session("nfnfg")) & ";", connection3)

                            connection3.Open()

                            reader3 = command3.ExecuteReader()

                            If reader3.HasRows Then
                                While reader3.Read()
                                    Otvet = reader3.GetString(0)

                                End While
                            Else
                                Console.WriteLine("No records returned.")
                            End If

                            reader3.Close()
                            connection3.Close()

                        Finally
                        End Try

                    End Using
                    Button5.Text = "Открыть файл " + Trim(Otvet)
                    Button5.Visible = True
                    Me.SetFocus(Button5)
                Else

                    Button5.Visible = False

                End If


                ''''''''''''''''''''''''''''''
                If Microsoft.VisualBasic.Right(Request.Url.AbsoluteUri, 4) = "aspx" Then

                    ' This is display mode, reached only by a URL ending in "aspx", that is, one
                    ' with no query string. A positive Session("nini") opens the incoming card in
                    ' Panel4; otherwise the list in Panel3 is shown. A URL with a query string
                    ' takes the Else branch, which stores ids and redirects back here.
                    If Session("nini") > 0 Then

                        Panel3.Visible = False
                        Panel4.Visible = True
                        Panel5.Visible = False
                        Panel6.Visible = False

                        Using connection As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                            Dim command As SqlClient.SqlCommand
                            Dim reader As SqlClient.SqlDataReader

                            Try

                                ' The vx row with nom = nini fills the card. Columns are read by
                                ' position, so the SELECT list and each Get index below must
                                ' change together. Column 17 must be bit and 18 numeric; every
                                ' other column is read with GetString and throws on NULL.
                                command = New SqlClient.SqlCommand("SELECT nmestonah,datt0,nosit,tip,otpr,Nish,Datish0,Pol,Dop5,tema,Dop6,dapo0,Dresol0,Dop4,Nashin,Nashdat0,dkk0,ktr,period,Dsnk0,Otmet,Mestonah,Dop1,Dop2,Dop3,foto2 FROM vx where nom = " & Str(Session("nini")) & ";", connection)
                                connection.Open()

                                reader = command.ExecuteReader()

                                If reader.HasRows Then
                                    While reader.Read()
                                        Console.WriteLine(reader.GetString(0) & vbTab & reader.GetString(1) & vbTab & reader.GetString(2) & vbTab & reader.GetString(3) & vbTab & reader.GetString(4) & vbTab & reader.GetString(5) & vbTab & reader.GetString(6) & vbTab & reader.GetString(7) & vbTab & reader.GetString(8) & vbTab & reader.GetString(9) & vbTab & reader.GetString(10) & vbTab & reader.GetString(11) & vbTab & reader.GetString(12) & vbTab & reader.GetString(13) & vbTab & reader.GetString(14) & vbTab & reader.GetString(15) & vbTab & reader.GetString(16) & vbTab & reader.GetBoolean(17) & vbTab & reader.GetDecimal(18) & vbTab & reader.GetString(19) & vbTab & reader.GetString(20) & vbTab & reader.GetString(21) & vbTab & reader.GetString(22) & vbTab & reader.GetString(23) & vbTab & reader.GetString(24) & vbTab & reader.GetString(25))

                                        Nomervx.Text = reader.GetString(0)
                                        Datvx.Text = reader.GetString(1)
                                        Nositvx.Text = reader.GetString(2)
                                        Tipvx.Text = reader.GetString(3)
                                        Otprvx.Text = reader.GetString(4)

                                        Nishvx.Text = reader.GetString(5)
                                        Datishvx.Text = reader.GetString(6)
                                        Polvx.Text = reader.GetString(7)
                                        Dop5vx.Text = reader.GetString(8)
                                        Temavx.Text = reader.GetString(9)
                                        Dop6vx.Text = reader.GetString(10)
                                        Dapovx.Text = reader.GetString(11)
                                        Dresolvx.Text = reader.GetString(12)
                                        Dop4vx.Text = reader.GetString(13)
                                        Nashinvx.Text = reader.GetString(14)
                                        Nashdatvx.Text = reader.GetString(15)
                                        Dkkvx.Text = reader.GetString(16)
                                        ' The ktr bit shows as "Да" for True and "Нет" for False.
                                        If reader.GetBoolean(17) = True Then
                                            Ktrvx.Text = "Да"
                                        Else
                                            Ktrvx.Text = "Нет"
                                        End If

                                        ' Period codes 0 to 3 map to four labels. Any other value
                                        ' matches none of the tests, and Periodvx keeps the text
                                        ' it already had.
                                        If reader.GetDecimal(18) = 0 Then Periodvx.Text = "Разово"
                                        If reader.GetDecimal(18) = 1 Then Periodvx.Text = "Ежемесячно"
                                        If reader.GetDecimal(18) = 2 Then Periodvx.Text = "Ежеквартально"
                                        If reader.GetDecimal(18) = 3 Then Periodvx.Text = "Ежегодно"

                                        Dsnkvx.Text = reader.GetString(19)
                                        Otmetvx.Text = reader.GetString(20)
                                        Mestonahvx.Text = reader.GetString(21)
                                        Dop1vx.Text = reader.GetString(22)
                                        Dop2vx.Text = reader.GetString(23)
                                        Dop3vx.Text = reader.GetString(24)

                                        ' An empty foto2 hides Panel7. Otherwise Button9 carries
                                        ' the file path after the same "Открыть файл " prefix that
                                        ' OpenFile strips.
                                        If Trim(reader.GetString(25)) = "" Then
                                            Panel7.Visible = False
                                        Else
                                            Button9.Text = "Открыть файл " + Trim(reader.GetString(25))

                                            Label1.Text = "Произвольный файл: "

                                            Panel7.Visible = True
                                        End If

                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader.Close()
                                connection.Close()

                            Finally
                            End Try

                        End Using

                    Else

                        ' With no card id, the list panel is shown and nini is written as 0,
                        ' replacing a missing key with an explicit zero.
                        Panel3.Visible = True
                        Panel4.Visible = False
                        Panel5.Visible = False
                        Panel6.Visible = False
                        Session("nini") = 0

                    End If

                Else

                    ' Link mode. Every file id of this kind is cleared first, so after the
                    ' redirect at most the one named by this link is set. nini is not cleared
                    ' here, so an "if=", "ip=" or "ig=" link leaves an already open card open.
                    Session("nfnf") = 0
                    Session("nfnfp") = 0
                    Session("nfnfg") = 0

                    ' With viv False, the user's login9 row grants access to all documents, and
                    ' the id is stored without any check. CInt rounds a fractional value and
                    ' throws on text that is not a number, for example a value emptied by the
                    ' replacements above.
                    If viv = False Then

                        If ChastModif = "id=" Then Session("nini") = CInt(ChisloModif)
                        If ChastModif = "if=" Then Session("nfnf") = CInt(ChisloModif)
                        If ChastModif = "ip=" Then Session("nfnfp") = CInt(ChisloModif)
                        If ChastModif = "ig=" Then Session("nfnfg") = CInt(ChisloModif)
                        ' Response.Redirect with one argument ends the current response, so
                        ' nothing after it in Page_Load runs. The next request arrives at the bare
                        ' URL and enters display mode with the stored id.
                        Response.Redirect("Default.aspx")

                    Else

                        ' With viv True, each link type is checked against the target document's
                        ' people before its id is stored, and a failed check writes 0. A document
                        ' that is not found leaves the key as it was: the earlier nini for "id=",
                        ' the 0 written above for the file links.
                        If ChastModif = "id=" Then

                            Using connection As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command As SqlClient.SqlCommand
                                Dim reader As SqlClient.SqlDataReader

                                Try

                                    ' Here the id is passed as a parameter. ISNULL turns NULL
                                    ' otvall columns into '', so the GetString reads and InStr
                                    ' calls below still work on them.
                                    command = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, Pol, Dop6, ISNULL(otvall,''), ISNULL(otvall1,''), ISNULL(otvall2,''), ISNULL(otvall3,'') FROM vx where nom = @nom;", connection)
                                    command.Parameters.AddWithValue("@nom", ChisloModif)
                                    connection.Open()

                                    reader = command.ExecuteReader()

                                    If reader.HasRows Then
                                        While reader.Read()
                                            Console.WriteLine(reader.GetString(0) + vbTab + reader.GetString(1) + vbTab + reader.GetString(2) + vbTab + reader.GetString(3) + vbTab + reader.GetString(4) + vbTab + reader.GetString(5) + vbTab + reader.GetString(6) + vbTab + reader.GetString(7) + vbTab + reader.GetString(8) + vbTab + reader.GetString(9) + vbTab + reader.GetString(10))

                                            ' Access is granted when the trimmed pop1..pop5 equal
                                            ' the user's name or Session("aad"), when Pol or Dop6
                                            ' equals the user's name, or when the name occurs
                                            ' anywhere in one of the four otvall texts. InStr
                                            ' returns the 1-based position, 0 when absent: the
                                            ' name "cd" in "ab, cd" gives 5. VB's Or evaluates
                                            ' every comparison, even after one is already true.
                                            If Trim(reader.GetString(0)) = Session("usverr") Or Trim(reader.GetString(1)) = Session("usverr") Or Trim(reader.GetString(2)) = Session("usverr") Or Trim(reader.GetString(3)) = Session("usverr") Or Trim(reader.GetString(4)) = Session("usverr") _
                                            Or Trim(reader.GetString(0)) = Session("aad") Or Trim(reader.GetString(1)) = Session("aad") Or Trim(reader.GetString(2)) = Session("aad") Or Trim(reader.GetString(3)) = Session("aad") Or Trim(reader.GetString(4)) = Session("aad") Or Trim(reader.GetString(5)) = Session("usverr") Or Trim(reader.GetString(6)) = Session("usverr") Or InStr(1, Trim(reader.GetString(7)), Session("usverr")) > 0 Or InStr(1, Trim(reader.GetString(8)), Session("usverr")) > 0 Or InStr(1, Trim(reader.GetString(9)), Session("usverr")) > 0 Or InStr(1, Trim(reader.GetString(10)), Session("usverr")) > 0 Then

                                                Session("nini") = CInt(ChisloModif)

                                            Else

                                                Session("nini") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader.Close()
                                    connection.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        ' A file link carries the file's dopn. The first query maps it through
                        ' fotvx.nnreg to the number of the vx document, and the second applies the
                        ' same access test to that document. nfn stays 0 when no fotvx row
                        ' matches, so the second query then looks for nom = 0.
                        If ChastModif = "if=" Then

                            Using connection1 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command1 As SqlClient.SqlCommand
                                Dim reader1 As SqlClient.SqlDataReader
                                Dim nfn As Decimal

                                Try

                                    command1 = New SqlClient.SqlCommand("SELECT nnreg FROM fotvx where dopn = @dopn;", connection1)
                                    command1.Parameters.AddWithValue("@dopn", ChisloModif)
                                    connection1.Open()

                                    reader1 = command1.ExecuteReader()

                                    If reader1.HasRows Then
                                        While reader1.Read()
                                            Console.WriteLine(reader1.GetDecimal(0))
                                            ' With several fotvx rows for one dopn, the last nnreg
                                            ' read is the one tested.
                                            nfn = reader1.GetDecimal(0)
                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader1.Close()


                                    ' Str(nfn) produces text such as " 12", which is concatenated
                                    ' into the command.
                                    command1 = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, Pol, Dop6, ISNULL(otvall,''), ISNULL(otvall1,''), ISNULL(otvall2,''), ISNULL(otvall3,'') FROM vx where nom = " & Str(nfn) & ";", connection1)

                                    reader1 = command1.ExecuteReader()

                                    If reader1.HasRows Then
                                        While reader1.Read()
                                            Console.WriteLine(reader1.GetString(0) + vbTab + reader1.GetString(1) + vbTab + reader1.GetString(2) + vbTab + reader1.GetString(3) + vbTab + reader1.GetString(4) + vbTab + reader1.GetString(5) + vbTab + reader1.GetString(6) + vbTab + reader1.GetString(7) + vbTab + reader1.GetString(8) + vbTab + reader1.GetString(9) + vbTab + reader1.GetString(10))

                                            If Trim(reader1.GetString(0)) = Session("usverr") Or Trim(reader1.GetString(1)) = Session("usverr") Or Trim(reader1.GetString(2)) = Session("usverr") Or Trim(reader1.GetString(3)) = Session("usverr") Or Trim(reader1.GetString(4)) = Session("usverr") _
                                            Or Trim(reader1.GetString(0)) = Session("aad") Or Trim(reader1.GetString(1)) = Session("aad") Or Trim(reader1.GetString(2)) = Session("aad") Or Trim(reader1.GetString(3)) = Session("aad") Or Trim(reader1.GetString(4)) = Session("aad") Or Trim(reader1.GetString(5)) = Session("usverr") Or Trim(reader1.GetString(6)) = Session("usverr") Or InStr(1, Trim(reader1.GetString(7)), Session("usverr")) > 0 Or InStr(1, Trim(reader1.GetString(8)), Session("usverr")) > 0 Or InStr(1, Trim(reader1.GetString(9)), Session("usverr")) > 0 Or InStr(1, Trim(reader1.GetString(10)), Session("usverr")) > 0 Then

                                                Session("nfnf") = CInt(ChisloModif)

                                            Else

                                                Session("nfnf") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader1.Close()
                                    connection1.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        ' An "ip=" link maps its nono through vxpril.nomm to the vx document, then
                        ' runs the same access test on it.
                        If ChastModif = "ip=" Then

                            Using connection2 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command2 As SqlClient.SqlCommand
                                Dim reader2 As SqlClient.SqlDataReader
                                Dim nfn As Decimal

                                Try

                                    command2 = New SqlClient.SqlCommand("SELECT nomm FROM vxpril where nono = @nono;", connection2)
                                    command2.Parameters.AddWithValue("@nono", ChisloModif)
                                    connection2.Open()

                                    reader2 = command2.ExecuteReader()

                                    If reader2.HasRows Then
                                        While reader2.Read()

                                            Console.WriteLine(reader2.GetDecimal(0))
                                            nfn = reader2.GetDecimal(0)

                                        End While
                                    Else

                                        Console.WriteLine("No rows found.")

                                    End If
                                    reader2.Close()

                                    command2 = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, Pol, Dop6, ISNULL(otvall,''), ISNULL(otvall1,''), ISNULL(otvall2,''), ISNULL(otvall3,'') FROM vx where nom = " & Str(nfn) & ";", connection2)
                                    reader2 = command2.ExecuteReader()

                                    If reader2.HasRows Then
                                        While reader2.Read()
                                            Console.WriteLine(reader2.GetString(0) + vbTab + reader2.GetString(1) + vbTab + reader2.GetString(2) + vbTab + reader2.GetString(3) + vbTab + reader2.GetString(4) + vbTab + reader2.GetString(5) + vbTab + reader2.GetString(6) + vbTab + reader2.GetString(7) + vbTab + reader2.GetString(8) + vbTab + reader2.GetString(9) + vbTab + reader2.GetString(10))

                                            If Trim(reader2.GetString(0)) = Session("usverr") Or Trim(reader2.GetString(1)) = Session("usverr") Or Trim(reader2.GetString(2)) = Session("usverr") Or Trim(reader2.GetString(3)) = Session("usverr") Or Trim(reader2.GetString(4)) = Session("usverr") _
                                            Or Trim(reader2.GetString(0)) = Session("aad") Or Trim(reader2.GetString(1)) = Session("aad") Or Trim(reader2.GetString(2)) = Session("aad") Or Trim(reader2.GetString(3)) = Session("aad") Or Trim(reader2.GetString(4)) = Session("aad") Or Trim(reader2.GetString(5)) = Session("usverr") Or Trim(reader2.GetString(6)) = Session("usverr") Or InStr(1, Trim(reader2.GetString(7)), Session("usverr")) > 0 Or InStr(1, Trim(reader2.GetString(8)), Session("usverr")) > 0 Or InStr(1, Trim(reader2.GetString(9)), Session("usverr")) > 0 Or InStr(1, Trim(reader2.GetString(10)), Session("usverr")) > 0 Then

                                                Session("nfnfp") = CInt(ChisloModif)

                                            Else

                                                Session("nfnfp") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader2.Close()
                                    connection2.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        ' An "ig=" link maps its dopn through avxof.nnreg to the vx document
                        ' before the same test.
                        If ChastModif = "ig=" Then

                            Using connection3 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command3 As SqlClient.SqlCommand
                                Dim reader3 As SqlClient.SqlDataReader

                                Dim nfnx As Decimal

                                Try

                                    command3 = New SqlClient.SqlCommand("SELECT nnreg FROM avxof where dopn = @dopn;", connection3)
                                    command3.Parameters.AddWithValue("@dopn", ChisloModif)
                                    connection3.Open()

                                    reader3 = command3.ExecuteReader()

                                    If reader3.HasRows Then
                                        While reader3.Read()
                                            Console.WriteLine(reader3.GetDecimal(0))
                                            nfnx = reader3.GetDecimal(0)
                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader3.Close()


                                    command3 = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, Pol, Dop6, ISNULL(otvall,''), ISNULL(otvall1,''), ISNULL(otvall2,''), ISNULL(otvall3,'') FROM vx where nom = " & Str(nfnx) & ";", connection3)

                                    reader3 = command3.ExecuteReader()

                                    If reader3.HasRows Then
                                        While reader3.Read()
                                            Console.WriteLine(reader3.GetString(0) + vbTab + reader3.GetString(1) + vbTab + reader3.GetString(2) + vbTab + reader3.GetString(3) + vbTab + reader3.GetString(4) + vbTab + reader3.GetString(5) + vbTab + reader3.GetString(6) + vbTab + reader3.GetString(7) + vbTab + reader3.GetString(8) + vbTab + reader3.GetString(9) + vbTab + reader3.GetString(10))

                                            If Trim(reader3.GetString(0)) = Session("usverr") Or Trim(reader3.GetString(1)) = Session("usverr") Or Trim(reader3.GetString(2)) = Session("usverr") Or Trim(reader3.GetString(3)) = Session("usverr") Or Trim(reader3.GetString(4)) = Session("usverr") _
                                            Or Trim(reader3.GetString(0)) = Session("aad") Or Trim(reader3.GetString(1)) = Session("aad") Or Trim(reader3.GetString(2)) = Session("aad") Or Trim(reader3.GetString(3)) = Session("aad") Or Trim(reader3.GetString(4)) = Session("aad") Or Trim(reader3.GetString(5)) = Session("usverr") Or Trim(reader3.GetString(6)) = Session("usverr") Or InStr(1, Trim(reader3.GetString(7)), Session("usverr")) > 0 Or InStr(1, Trim(reader3.GetString(8)), Session("usverr")) > 0 Or InStr(1, Trim(reader3.GetString(9)), Session("usverr")) > 0 Or InStr(1, Trim(reader3.GetString(10)), Session("usverr")) > 0 Then

                                                Session("nfnfg") = CInt(ChisloModif)

                                            Else

                                                Session("nfnfg") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader3.Close()
                                    connection3.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        ' The redirect happens whatever the checks decided. Their result survives
                        ' only in the session keys, which the display-mode branch reads on the
                        ' next request.
                        Response.Redirect("Default.aspx")
                    End If

                End If

            End If
            ''''''''''''''''''''''''''''
            If DropDownList1.SelectedValue = "Исходящие" Then

                ' Outgoing kind. File buttons come from fotis (Button1) and aisof (Button6). No
                ' "ip=" table is queried for this kind, so Session("nfnfp") is neither shown nor
                ' cleared in this branch.
                If Session("nfnf") > 0 Then

                    Dim Otvet As String
                    Otvet = ""
                    Using connection1 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim command1 As SqlClient.SqlCommand
                        Dim reader1 As SqlClient.SqlDataReader
                        Try

                            ' Same pattern as the incoming file buttons: the put path of the last
                            ' matching fotis row goes after the prefix that OpenFile strips.
                            command1 = New SqlClient.SqlCommand("SELECT put FROM fotis where dopn = " & Str(Session("nfnf")) & ";", connection1)

                            connection1.Open()

                            reader1 = command1.ExecuteReader()

                            If reader1.HasRows Then
                                While reader1.Read()
                                    Otvet = reader1.GetString(0)

                                End While
                            Else
                                Console.WriteLine("No records returned.")
                            End If

                            reader1.Close()
                            connection1.Close()

                        Finally
                        End Try

                    End Using
                    Button1.Text = "Открыть файл " + Trim(Otvet)
                    Button1.Visible = True
                    Me.SetFocus(Button1)
                Else

                    Button1.Visible = False

                End If

                ' The aisof foto1 path for nfnfg goes onto Button6 with the same prefix.
                If Session("nfnfg") > 0 Then

                    Dim Otvet As String
                    Otvet = ""
                    Using connection3 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim command3 As SqlClient.SqlCommand
                        Dim reader3 As SqlClient.SqlDataReader
                        Try

                            command3 = New SqlClient.SqlCommand("SELECT foto1 FROM aisof where dopn = " & Str(Session("nfnfg")) & ";", connection3)

                            connection3.Open()

                            reader3 = command3.ExecuteReader()

                            If reader3.HasRows Then
                                While reader3.Read()
                                    Otvet = reader3.GetString(0)

                                End While
                            Else
                                Console.WriteLine("No records returned.")
                            End If

                            reader3.Close()
                            connection3.Close()

                        Finally
                        End Try

                    End Using
                    Button6.Text = "Открыть файл " + Trim(Otvet)
                    Button6.Visible = True
                    Me.SetFocus(Button6)
                Else

                    Button6.Visible = False

                End If

                ''''''''''''''''''''''''''''
                If Microsoft.VisualBasic.Right(Request.Url.AbsoluteUri, 4) = "aspx" Then

                    ' Display mode for outgoing: Panel5 is filled from the [is] row whose nomis
                    ' equals nini. The table name is bracketed because IS is a T-SQL keyword.
                    If Session("nini") > 0 Then

                        Panel3.Visible = False
                        Panel4.Visible = False
                        Panel5.Visible = True
                        Panel6.Visible = False

                        Using connection As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))

                            Dim command As SqlClient.SqlCommand
                            Dim reader As SqlClient.SqlDataReader

                            Try

                                ' Twenty-seven columns are read by position; column 15 must be
                                ' bit, 16 numeric, and the rest text that is not NULL.
                                command = New SqlClient.SqlCommand("SELECT nmestonah,datt0,vxnom,dvxo0,nosit,tip,pol,nvxpol,dpol0,otprav,ispol,namdok,tema,Mestonah,dsk0,kon,period,datisp0,Dop1,Dop2,Dop3,foto2,doppol1,doppol2,doppol3,doppol4,blank FROM [is] where nomis = " & Str(Session("nini")) & ";", connection)
                                connection.Open()

                                reader = command.ExecuteReader()

                                If reader.HasRows Then
                                    While reader.Read()
                                        Console.WriteLine(reader.GetString(0) & vbTab & reader.GetString(1) & vbTab & reader.GetString(2) & vbTab & reader.GetString(3) & vbTab & reader.GetString(4) & vbTab & reader.GetString(5) & vbTab & reader.GetString(6) & vbTab & reader.GetString(7) & vbTab & reader.GetString(8) & vbTab & reader.GetString(9) & vbTab & reader.GetString(10) & vbTab & reader.GetString(11) & vbTab & reader.GetString(12) & vbTab & reader.GetString(13) & vbTab & reader.GetString(14) & vbTab & reader.GetBoolean(15) & vbTab & reader.GetDecimal(16) & vbTab & reader.GetString(17) & vbTab & reader.GetString(18) & vbTab & reader.GetString(19) & vbTab & reader.GetString(20) & vbTab & reader.GetString(21) & vbTab & reader.GetString(22) & vbTab & reader.GetString(23) & vbTab & reader.GetString(24) & vbTab & reader.GetString(25) & vbTab & reader.GetString(26))
                                        ' The number label joins the trimmed nmestonah and blank
                                        ' with one space, so an empty blank leaves a trailing
                                        ' space.
                                        Nomeris.Text = Trim(reader.GetString(0)) + " " + Trim(reader.GetString(26))
                                        Datis.Text = reader.GetString(1)
                                        Nomvxis.Text = reader.GetString(2)
                                        Datvxis.Text = reader.GetString(3)
                                        Nositis.Text = reader.GetString(4)
                                        Tipis.Text = reader.GetString(5)
                                        ' Pol is followed by each non-empty doppol1..doppol4,
                                        ' joined by ", ". With pol "A", doppol1 "" and doppol2
                                        ' "B", the label reads "A, B". The empty Then branches are
                                        ' what skip the blank columns.
                                        uschet = Trim(reader.GetString(6))
                                        If Trim(reader.GetString(22)) = "" Then
                                        Else
                                            uschet = uschet + ", " + Trim(reader.GetString(22))
                                        End If
                                        If Trim(reader.GetString(23)) = "" Then
                                        Else
                                            uschet = uschet + ", " + Trim(reader.GetString(23))
                                        End If
                                        If Trim(reader.GetString(24)) = "" Then
                                        Else
                                            uschet = uschet + ", " + Trim(reader.GetString(24))
                                        End If
                                        If Trim(reader.GetString(25)) = "" Then
                                        Else
                                            uschet = uschet + ", " + Trim(reader.GetString(25))
                                        End If
                                        Polis.Text = uschet
                                        Nvxpolis.Text = reader.GetString(7)
                                        Dpolis.Text = reader.GetString(8)
                                        Otpravis.Text = reader.GetString(9)

                                        Ispolis.Text = reader.GetString(10)
                                        Namdokis.Text = reader.GetString(11)
                                        Temais.Text = reader.GetString(12)
                                        Mestonahis.Text = reader.GetString(13)
                                        Dskis.Text = reader.GetString(14)
                                        ' The kon bit shows as "Да" or "Нет". The period code then
                                        ' maps 0 to 3 to the same four labels as the incoming
                                        ' card, and any other code leaves the label's previous
                                        ' text.
                                        If reader.GetBoolean(15) = True Then
                                            Konis.Text = "Да"
                                        Else
                                            Konis.Text = "Нет"
                                        End If

                                        If reader.GetDecimal(16) = 0 Then Periodis.Text = "Разово"
                                        If reader.GetDecimal(16) = 1 Then Periodis.Text = "Ежемесячно"
                                        If reader.GetDecimal(16) = 2 Then Periodis.Text = "Ежеквартально"
                                        If reader.GetDecimal(16) = 3 Then Periodis.Text = "Ежегодно"

                                        Datispis.Text = reader.GetString(17)

                                        Dop1is.Text = reader.GetString(18)
                                        Dop2is.Text = reader.GetString(19)
                                        Dop3is.Text = reader.GetString(20)

                                        ' An empty foto2 hides Panel8. Otherwise Button10 carries
                                        ' the path after the OpenFile prefix.
                                        If Trim(reader.GetString(21)) = "" Then
                                            Panel8.Visible = False
                                        Else
                                            Button10.Text = "Открыть файл " + Trim(reader.GetString(21))

                                            Label2.Text = "Произвольный файл: "

                                            Panel8.Visible = True
                                        End If

                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader.Close()
                                connection.Close()

                            Finally
                            End Try

                        End Using

                    Else

                        Panel3.Visible = True
                        Panel4.Visible = False
                        Panel5.Visible = False
                        Panel6.Visible = False
                        Session("nini") = 0

                    End If

                Else

                    ' Link mode for outgoing clears only nfnf and nfnfg, the two file ids this
                    ' kind uses.
                    Session("nfnf") = 0
                    Session("nfnfg") = 0

                    ' Unchecked path, as for incoming but without "ip=". An "ip=" link is
                    ' therefore redirected with no id stored.
                    If viv = False Then

                        If ChastModif = "id=" Then Session("nini") = CInt(ChisloModif)
                        If ChastModif = "if=" Then Session("nfnf") = CInt(ChisloModif)
                        If ChastModif = "ig=" Then Session("nfnfg") = CInt(ChisloModif)
                        Response.Redirect("Default.aspx")

                    Else

                        If ChastModif = "id=" Then

                            Using connection As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command As SqlClient.SqlCommand
                                Dim reader As SqlClient.SqlDataReader

                                Try

                                    ' Outgoing access: pop1..pop5 are compared with the user's
                                    ' name and Session("aad"), and Otprav or Ispol with the user's
                                    ' name. This test has no otvall columns.
                                    command = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, Otprav, Ispol FROM [is] where nomis = @nomis;", connection)
                                    command.Parameters.AddWithValue("@nomis", ChisloModif)
                                    connection.Open()

                                    reader = command.ExecuteReader()

                                    If reader.HasRows Then
                                        While reader.Read()
                                            Console.WriteLine(reader.GetString(0) + vbTab + reader.GetString(1) + vbTab + reader.GetString(2) + vbTab + reader.GetString(3) + vbTab + reader.GetString(4) + vbTab + reader.GetString(5) + vbTab + reader.GetString(6))

                                            If Trim(reader.GetString(0)) = Session("usverr") Or Trim(reader.GetString(1)) = Session("usverr") Or Trim(reader.GetString(2)) = Session("usverr") Or Trim(reader.GetString(3)) = Session("usverr") Or Trim(reader.GetString(4)) = Session("usverr") _
                                    Or Trim(reader.GetString(0)) = Session("aad") Or Trim(reader.GetString(1)) = Session("aad") Or Trim(reader.GetString(2)) = Session("aad") Or Trim(reader.GetString(3)) = Session("aad") Or Trim(reader.GetString(4)) = Session("aad") Or Trim(reader.GetString(5)) = Session("usverr") Or Trim(reader.GetString(6)) = Session("usverr") Then

                                                Session("nini") = CInt(ChisloModif)

                                            Else

                                                Session("nini") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader.Close()
                                    connection.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        ' An "if=" link maps its dopn through fotis.nnreg to the [is] document's
                        ' nomis.
                        If ChastModif = "if=" Then

                            Using connection1 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command1 As SqlClient.SqlCommand
                                Dim reader1 As SqlClient.SqlDataReader
                                Dim nfn As Decimal

                                Try

                                    command1 = New SqlClient.SqlCommand("SELECT nnreg FROM fotis where dopn = @dopn;", connection1)
                                    command1.Parameters.AddWithValue("@dopn", ChisloModif)
                                    connection1.Open()

                                    reader1 = command1.ExecuteReader()

                                    If reader1.HasRows Then
                                        While reader1.Read()
                                            Console.WriteLine(reader1.GetDecimal(0))
                                            nfn = reader1.GetDecimal(0)
                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader1.Close()


                                    ' When no fotis row matched, nfn is 0 and this looks for nomis
                                    ' = 0, leaving Session("nfnf") at the 0 written above unless
                                    ' such a row exists.
                                    command1 = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, Otprav, Ispol FROM [is] where nomis = " & Str(nfn) & ";", connection1)

                                    reader1 = command1.ExecuteReader()

                                    If reader1.HasRows Then
                                        While reader1.Read()
                                            Console.WriteLine(reader1.GetString(0) + vbTab + reader1.GetString(1) + vbTab + reader1.GetString(2) + vbTab + reader1.GetString(3) + vbTab + reader1.GetString(4) + vbTab + reader1.GetString(5) + vbTab + reader1.GetString(6))

                                            If Trim(reader1.GetString(0)) = Session("usverr") Or Trim(reader1.GetString(1)) = Session("usverr") Or Trim(reader1.GetString(2)) = Session("usverr") Or Trim(reader1.GetString(3)) = Session("usverr") Or Trim(reader1.GetString(4)) = Session("usverr") _
                                    Or Trim(reader1.GetString(0)) = Session("aad") Or Trim(reader1.GetString(1)) = Session("aad") Or Trim(reader1.GetString(2)) = Session("aad") Or Trim(reader1.GetString(3)) = Session("aad") Or Trim(reader1.GetString(4)) = Session("aad") Or Trim(reader1.GetString(5)) = Session("usverr") Or Trim(reader1.GetString(6)) = Session("usverr") Then

                                                Session("nfnf") = CInt(ChisloModif)

                                            Else

                                                Session("nfnf") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader1.Close()
                                    connection1.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        ' An "ig=" link maps its dopn through aisof.nnreg the same way.
                        If ChastModif = "ig=" Then

                            Using connection3 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command3 As SqlClient.SqlCommand
                                Dim reader3 As SqlClient.SqlDataReader
                                Dim nfnx As Decimal

                                Try

                                    command3 = New SqlClient.SqlCommand("SELECT nnreg FROM aisof where dopn = @dopn;", connection3)
                                    command3.Parameters.AddWithValue("@dopn", ChisloModif)
                                    connection3.Open()

                                    reader3 = command3.ExecuteReader()

                                    If reader3.HasRows Then
                                        While reader3.Read()
                                            Console.WriteLine(reader3.GetDecimal(0))
                                            nfnx = reader3.GetDecimal(0)
                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader3.Close()


                                    command3 = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, Otprav, Ispol FROM [is] where nomis = " & Str(nfnx) & ";", connection3)

                                    reader3 = command3.ExecuteReader()

                                    If reader3.HasRows Then
                                        While reader3.Read()
                                            Console.WriteLine(reader3.GetString(0) + vbTab + reader3.GetString(1) + vbTab + reader3.GetString(2) + vbTab + reader3.GetString(3) + vbTab + reader3.GetString(4) + vbTab + reader3.GetString(5) + vbTab + reader3.GetString(6))

                                            If Trim(reader3.GetString(0)) = Session("usverr") Or Trim(reader3.GetString(1)) = Session("usverr") Or Trim(reader3.GetString(2)) = Session("usverr") Or Trim(reader3.GetString(3)) = Session("usverr") Or Trim(reader3.GetString(4)) = Session("usverr") _
                                    Or Trim(reader3.GetString(0)) = Session("aad") Or Trim(reader3.GetString(1)) = Session("aad") Or Trim(reader3.GetString(2)) = Session("aad") Or Trim(reader3.GetString(3)) = Session("aad") Or Trim(reader3.GetString(4)) = Session("aad") Or Trim(reader3.GetString(5)) = Session("usverr") Or Trim(reader3.GetString(6)) = Session("usverr") Then

                                                Session("nfnfg") = CInt(ChisloModif)

                                            Else

                                                Session("nfnfg") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader3.Close()
                                    connection3.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        ' As for incoming, the redirect is unconditional and the next request
                        ' reads the stored ids.
                        Response.Redirect("Default.aspx")
                    End If

                End If

            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If DropDownList1.SelectedValue = "Внутренние" Then

                ' Internal kind. File buttons come from fotvnu (Button2), vnpril (Button4) and
                ' avnof (Button7), each filled from the last matching row.
                If Session("nfnf") > 0 Then

                    Dim Otvet As String
                    Otvet = ""
                    Using connection1 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim command1 As SqlClient.SqlCommand
                        Dim reader1 As SqlClient.SqlDataReader
                        Try

                            command1 = New SqlClient.SqlCommand("SELECT put FROM fotvnu where dopn = " & Str(Session("nfnf")) & ";", connection1)

                            connection1.Open()

                            reader1 = command1.ExecuteReader()

                            If reader1.HasRows Then
                                While reader1.Read()
                                    Otvet = reader1.GetString(0)

                                End While
                            Else
                                Console.WriteLine("No records returned.")
                            End If

                            reader1.Close()
                            connection1.Close()

                        Finally
                        End Try

                    End Using
                    Button2.Text = "Открыть файл " + Trim(Otvet)
                    Button2.Visible = True
                    Me.SetFocus(Button2)
                Else

                    Button2.Visible = False

                End If

                ' The vnpril pdf path for nfnfp goes onto Button4.
                If Session("nfnfp") > 0 Then

                    Dim Otvet As String
                    Otvet = ""
                    Using connection2 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim command2 As SqlClient.SqlCommand
                        Dim reader2 As SqlClient.SqlDataReader
                        Try

                            command2 = New SqlClient.SqlCommand("SELECT pdf FROM vnpril where nono = " & Str(Session("nfnfp")) & ";", connection2)

                            connection2.Open()

                            reader2 = command2.ExecuteReader()

                            If reader2.HasRows Then
                                While reader2.Read()
                                    Otvet = reader2.GetString(0)

                                End While
                            Else
                                Console.WriteLine("No records returned.")
                            End If

                            reader2.Close()
                            connection2.Close()

                        Finally
                        End Try

                    End Using
                    Button4.Text = "Открыть файл " + Trim(Otvet)
                    Button4.Visible = True
                    Me.SetFocus(Button4)
                Else

                    Button4.Visible = False

                End If

                ' The avnof foto1 path for nfnfg goes onto Button7.
                If Session("nfnfg") > 0 Then

                    Dim Otvet As String
                    Otvet = ""
                    Using connection3 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                        Dim command3 As SqlClient.SqlCommand
                        Dim reader3 As SqlClient.SqlDataReader
                        Try

                            command3 = New SqlClient.SqlCommand("SELECT foto1 FROM avnof where dopn = " & Str(Session("nfnfg")) & ";", connection3)

                            connection3.Open()

                            reader3 = command3.ExecuteReader()

                            If reader3.HasRows Then
                                While reader3.Read()
                                    Otvet = reader3.GetString(0)

                                End While
                            Else
                                Console.WriteLine("No records returned.")
                            End If

                            reader3.Close()
                            connection3.Close()

                        Finally
                        End Try

                    End Using
                    Button7.Text = "Открыть файл " + Trim(Otvet)
                    Button7.Visible = True
                    Me.SetFocus(Button7)
                Else

                    Button7.Visible = False

                End If

                ''''''''''''''''''''''''''''''
                If Microsoft.VisualBasic.Right(Request.Url.AbsoluteUri, 4) = "aspx" Then

                    ' Display mode for internal: Panel6 is filled from the vnu row whose nomis
                    ' equals nini.
                    If Session("nini") > 0 Then

                        Panel3.Visible = False
                        Panel4.Visible = False
                        Panel5.Visible = False
                        Panel6.Visible = True

                        Using connection As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))

                            Dim command As SqlClient.SqlCommand
                            Dim reader As SqlClient.SqlDataReader

                            Try

                                ' Twenty columns are read by position; 12 must be bit, 13 numeric,
                                ' and the rest text that is not NULL.
                                command = New SqlClient.SqlCommand("SELECT nmestonah,datt0,vxnom,tip,pol,otprav,ispol,dapo0,nosit,tema,Mestonah,dsk0,kon,period,datisp0,Dop1,Dop2,Dop3,foto2,poluch FROM vnu where nomis = " & Str(Session("nini")) & ";", connection)
                                connection.Open()

                                reader = command.ExecuteReader()

                                If reader.HasRows Then
                                    While reader.Read()
                                        Console.WriteLine(reader.GetString(0) & vbTab & reader.GetString(1) & vbTab & reader.GetString(2) & vbTab & reader.GetString(3) & vbTab & reader.GetString(4) & vbTab & reader.GetString(5) & vbTab & reader.GetString(6) & vbTab & reader.GetString(7) & vbTab & reader.GetString(8) & vbTab & reader.GetString(9) & vbTab & reader.GetString(10) & vbTab & reader.GetString(11) & vbTab & reader.GetBoolean(12) & vbTab & reader.GetDecimal(13) & vbTab & reader.GetString(14) & vbTab & reader.GetString(15) & vbTab & reader.GetString(16) & vbTab & reader.GetString(17) & vbTab & reader.GetString(18) & vbTab & reader.GetString(19))

                                        Nomervnu.Text = reader.GetString(0)
                                        Datvnu.Text = reader.GetString(1)
                                        Dopnomvnu.Text = reader.GetString(2)
                                        Tipvnu.Text = reader.GetString(3)
                                        ' Polvnu shows poluch from column 19, while column 4, pol,
                                        ' goes to Rasprvnu. The label order here does not follow
                                        ' the column order.
                                        Polvnu.Text = reader.GetString(19)
                                        Rasprvnu.Text = reader.GetString(4)
                                        Otpravvn.Text = reader.GetString(5)
                                        Ispolvn.Text = reader.GetString(6)
                                        Dapovn.Text = reader.GetString(7)
                                        Nositvn.Text = reader.GetString(8)
                                        Temavn.Text = reader.GetString(9)
                                        Mestonahvn.Text = reader.GetString(10)
                                        Dskvn.Text = reader.GetString(11)
                                        ' The kon bit shows as "Да" or "Нет"; the period codes 0
                                        ' to 3 follow the same mapping as the other cards.
                                        If reader.GetBoolean(12) = True Then
                                            Konvn.Text = "Да"
                                        Else
                                            Konvn.Text = "Нет"
                                        End If

                                        If reader.GetDecimal(13) = 0 Then Periodvn.Text = "Разово"
                                        If reader.GetDecimal(13) = 1 Then Periodvn.Text = "Ежемесячно"
                                        If reader.GetDecimal(13) = 2 Then Periodvn.Text = "Ежеквартально"
                                        If reader.GetDecimal(13) = 3 Then Periodvn.Text = "Ежегодно"

                                        Datispvn.Text = reader.GetString(14)

                                        Dop1vn.Text = reader.GetString(15)
                                        Dop2vn.Text = reader.GetString(16)
                                        Dop3vn.Text = reader.GetString(17)

                                        ' An empty foto2 in column 18 hides Panel9; otherwise
                                        ' Button11 carries its path.
                                        If Trim(reader.GetString(18)) = "" Then
                                            Panel9.Visible = False
                                        Else
                                            Button11.Text = "Открыть файл " + Trim(reader.GetString(18))

                                            Label3.Text = "Произвольный файл: "

                                            Panel9.Visible = True
                                        End If

                                    End While
                                Else
                                    Console.WriteLine("No rows found.")
                                End If
                                reader.Close()
                                connection.Close()

                            Finally
                            End Try

                        End Using

                    Else

                        Panel3.Visible = True
                        Panel4.Visible = False
                        Panel5.Visible = False
                        Panel6.Visible = False
                        Session("nini") = 0

                    End If

                Else

                    ' Link mode for internal clears all three file ids, because this kind has
                    ' three file tables.
                    Session("nfnf") = 0
                    Session("nfnfp") = 0
                    Session("nfnfg") = 0

                    If viv = False Then

                        If ChastModif = "id=" Then Session("nini") = CInt(ChisloModif)
                        If ChastModif = "if=" Then Session("nfnf") = CInt(ChisloModif)
                        If ChastModif = "ip=" Then Session("nfnfp") = CInt(ChisloModif)
                        If ChastModif = "ig=" Then Session("nfnfg") = CInt(ChisloModif)
                        Response.Redirect("Default.aspx")

                    Else

                        If ChastModif = "id=" Then

                            Using connection As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command As SqlClient.SqlCommand
                                Dim reader As SqlClient.SqlDataReader

                                Try

                                    ' Internal access adds poluch, Otprav and Ispol as exact
                                    ' matches and the four otvall texts as substring matches. All
                                    ' twelve columns are read as strings.
                                    command = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, poluch, Otprav, Ispol, ISNULL(otvall,''), ISNULL(otvall1,''), ISNULL(otvall2,''), ISNULL(otvall3,'') FROM vnu where nomis = @nomis;", connection)
                                    command.Parameters.AddWithValue("@nomis", ChisloModif)
                                    connection.Open()

                                    reader = command.ExecuteReader()

                                    If reader.HasRows Then
                                        While reader.Read()
                                            Console.WriteLine(reader.GetString(0) + vbTab + reader.GetString(1) + vbTab + reader.GetString(2) + vbTab + reader.GetString(3) + vbTab + reader.GetString(4) + vbTab + reader.GetString(5) + vbTab + reader.GetString(6) + vbTab + reader.GetString(7) + vbTab + reader.GetString(8) + vbTab + reader.GetString(9) + vbTab + reader.GetString(10) + vbTab + reader.GetString(11))

                                            ' The same occurrence rule applies to otvall: InStr
                                            ' greater than 0 anywhere in the trimmed text grants
                                            ' access.
                                            If Trim(reader.GetString(0)) = Session("usverr") Or Trim(reader.GetString(1)) = Session("usverr") Or Trim(reader.GetString(2)) = Session("usverr") Or Trim(reader.GetString(3)) = Session("usverr") Or Trim(reader.GetString(4)) = Session("usverr") _
                                    Or Trim(reader.GetString(0)) = Session("aad") Or Trim(reader.GetString(1)) = Session("aad") Or Trim(reader.GetString(2)) = Session("aad") Or Trim(reader.GetString(3)) = Session("aad") Or Trim(reader.GetString(4)) = Session("aad") Or Trim(reader.GetString(5)) = Session("usverr") Or Trim(reader.GetString(6)) = Session("usverr") Or Trim(reader.GetString(7)) = Session("usverr") Or InStr(1, Trim(reader.GetString(8)), Session("usverr")) > 0 Or InStr(1, Trim(reader.GetString(9)), Session("usverr")) > 0 Or InStr(1, Trim(reader.GetString(10)), Session("usverr")) > 0 Or InStr(1, Trim(reader.GetString(11)), Session("usverr")) > 0 Then

                                                Session("nini") = CInt(ChisloModif)

                                            Else

                                                Session("nini") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader.Close()
                                    connection.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        If ChastModif = "if=" Then

                            Using connection1 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command1 As SqlClient.SqlCommand
                                Dim reader1 As SqlClient.SqlDataReader
                                Dim nfn As Decimal

                                Try

                                    ' An "if=" link maps its dopn through fotvnu.nnreg to the vnu
                                    ' document's nomis.
                                    command1 = New SqlClient.SqlCommand("SELECT nnreg FROM fotvnu where dopn = @dopn;", connection1)
                                    command1.Parameters.AddWithValue("@dopn", ChisloModif)
                                    connection1.Open()

                                    reader1 = command1.ExecuteReader()

                                    If reader1.HasRows Then
                                        While reader1.Read()
                                            Console.WriteLine(reader1.GetDecimal(0))
                                            nfn = reader1.GetDecimal(0)
                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader1.Close()


                                    command1 = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, poluch, Otprav, Ispol, ISNULL(otvall,''), ISNULL(otvall1,''), ISNULL(otvall2,''), ISNULL(otvall3,'') FROM vnu where nomis = " & Str(nfn) & ";", connection1)

                                    reader1 = command1.ExecuteReader()

                                    If reader1.HasRows Then
                                        While reader1.Read()
                                            Console.WriteLine(reader1.GetString(0) + vbTab + reader1.GetString(1) + vbTab + reader1.GetString(2) + vbTab + reader1.GetString(3) + vbTab + reader1.GetString(4) + vbTab + reader1.GetString(5) + vbTab + reader1.GetString(6) + vbTab + reader1.GetString(7) + vbTab + reader1.GetString(8) + vbTab + reader1.GetString(9) + vbTab + reader1.GetString(10) + vbTab + reader1.GetString(11))

                                            If Trim(reader1.GetString(0)) = Session("usverr") Or Trim(reader1.GetString(1)) = Session("usverr") Or Trim(reader1.GetString(2)) = Session("usverr") Or Trim(reader1.GetString(3)) = Session("usverr") Or Trim(reader1.GetString(4)) = Session("usverr") _
                                    Or Trim(reader1.GetString(0)) = Session("aad") Or Trim(reader1.GetString(1)) = Session("aad") Or Trim(reader1.GetString(2)) = Session("aad") Or Trim(reader1.GetString(3)) = Session("aad") Or Trim(reader1.GetString(4)) = Session("aad") Or Trim(reader1.GetString(5)) = Session("usverr") Or Trim(reader1.GetString(6)) = Session("usverr") Or Trim(reader1.GetString(7)) = Session("usverr") Or InStr(1, Trim(reader1.GetString(8)), Session("usverr")) > 0 Or InStr(1, Trim(reader1.GetString(9)), Session("usverr")) > 0 Or InStr(1, Trim(reader1.GetString(10)), Session("usverr")) > 0 Or InStr(1, Trim(reader1.GetString(11)), Session("usverr")) > 0 Then

                                                Session("nfnf") = CInt(ChisloModif)

                                            Else

                                                Session("nfnf") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader1.Close()
                                    connection1.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        If ChastModif = "ip=" Then

                            Using connection2 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command2 As SqlClient.SqlCommand
                                Dim reader2 As SqlClient.SqlDataReader
                                Dim nfn As Decimal

                                Try

                                    ' An "ip=" link maps its nono through vnpril.nomm to the vnu
                                    ' document.
                                    command2 = New SqlClient.SqlCommand("SELECT nomm FROM vnpril where nono = @nono;", connection2)
                                    command2.Parameters.AddWithValue("@nono", ChisloModif)
                                    connection2.Open()

                                    reader2 = command2.ExecuteReader()

                                    If reader2.HasRows Then
                                        While reader2.Read()

                                            Console.WriteLine(reader2.GetDecimal(0))
                                            nfn = reader2.GetDecimal(0)

                                        End While
                                    Else

                                        Console.WriteLine("No rows found.")

                                    End If
                                    reader2.Close()

                                    command2 = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, poluch, Otprav, Ispol, ISNULL(otvall,''), ISNULL(otvall1,''), ISNULL(otvall2,''), ISNULL(otvall3,'') FROM vnu where nomis = " & Str(nfn) & ";", connection2)
                                    reader2 = command2.ExecuteReader()

                                    If reader2.HasRows Then
                                        While reader2.Read()
                                            Console.WriteLine(reader2.GetString(0) + vbTab + reader2.GetString(1) + vbTab + reader2.GetString(2) + vbTab + reader2.GetString(3) + vbTab + reader2.GetString(4) + vbTab + reader2.GetString(5) + vbTab + reader2.GetString(6) + vbTab + reader2.GetString(7) + vbTab + reader2.GetString(8) + vbTab + reader2.GetString(9) + vbTab + reader2.GetString(10) + vbTab + reader2.GetString(11))

                                            If Trim(reader2.GetString(0)) = Session("usverr") Or Trim(reader2.GetString(1)) = Session("usverr") Or Trim(reader2.GetString(2)) = Session("usverr") Or Trim(reader2.GetString(3)) = Session("usverr") Or Trim(reader2.GetString(4)) = Session("usverr") _
                                    Or Trim(reader2.GetString(0)) = Session("aad") Or Trim(reader2.GetString(1)) = Session("aad") Or Trim(reader2.GetString(2)) = Session("aad") Or Trim(reader2.GetString(3)) = Session("aad") Or Trim(reader2.GetString(4)) = Session("aad") Or Trim(reader2.GetString(5)) = Session("usverr") Or Trim(reader2.GetString(6)) = Session("usverr") Or Trim(reader2.GetString(7)) = Session("usverr") Or InStr(1, Trim(reader2.GetString(8)), Session("usverr")) > 0 Or InStr(1, Trim(reader2.GetString(9)), Session("usverr")) > 0 Or InStr(1, Trim(reader2.GetString(10)), Session("usverr")) > 0 Or InStr(1, Trim(reader2.GetString(11)), Session("usverr")) > 0 Then

                                                Session("nfnfp") = CInt(ChisloModif)

                                            Else

                                                Session("nfnfp") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader2.Close()
                                    connection2.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        If ChastModif = "ig=" Then

                            Using connection3 As New SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
                                Dim command3 As SqlClient.SqlCommand
                                Dim reader3 As SqlClient.SqlDataReader

                                Dim nfnx As Decimal

                                Try

                                    ' An "ig=" link maps its dopn through avnof.nnreg to the vnu
                                    ' document.
                                    command3 = New SqlClient.SqlCommand("SELECT nnreg FROM avnof where dopn = @dopn;", connection3)
                                    command3.Parameters.AddWithValue("@dopn", ChisloModif)
                                    connection3.Open()

                                    reader3 = command3.ExecuteReader()

                                    If reader3.HasRows Then
                                        While reader3.Read()
                                            Console.WriteLine(reader3.GetDecimal(0))
                                            nfnx = reader3.GetDecimal(0)
                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader3.Close()


                                    command3 = New SqlClient.SqlCommand("SELECT pop1, pop2, pop3, pop4, pop5, poluch, Otprav, Ispol, ISNULL(otvall,''), ISNULL(otvall1,''), ISNULL(otvall2,''), ISNULL(otvall3,'') FROM vnu where nomis = " & Str(nfnx) & ";", connection3)

                                    reader3 = command3.ExecuteReader()

                                    If reader3.HasRows Then
                                        While reader3.Read()
                                            Console.WriteLine(reader3.GetString(0) + vbTab + reader3.GetString(1) + vbTab + reader3.GetString(2) + vbTab + reader3.GetString(3) + vbTab + reader3.GetString(4) + vbTab + reader3.GetString(5) + vbTab + reader3.GetString(6) + vbTab + reader3.GetString(7) + vbTab + reader3.GetString(8) + vbTab + reader3.GetString(9) + vbTab + reader3.GetString(10) + vbTab + reader3.GetString(11))

                                            If Trim(reader3.GetString(0)) = Session("usverr") Or Trim(reader3.GetString(1)) = Session("usverr") Or Trim(reader3.GetString(2)) = Session("usverr") Or Trim(reader3.GetString(3)) = Session("usverr") Or Trim(reader3.GetString(4)) = Session("usverr") _
                                    Or Trim(reader3.GetString(0)) = Session("aad") Or Trim(reader3.GetString(1)) = Session("aad") Or Trim(reader3.GetString(2)) = Session("aad") Or Trim(reader3.GetString(3)) = Session("aad") Or Trim(reader3.GetString(4)) = Session("aad") Or Trim(reader3.GetString(5)) = Session("usverr") Or Trim(reader3.GetString(6)) = Session("usverr") Or Trim(reader3.GetString(7)) = Session("usverr") Or InStr(1, Trim(reader3.GetString(8)), Session("usverr")) > 0 Or InStr(1, Trim(reader3.GetString(9)), Session("usverr")) > 0 Or InStr(1, Trim(reader3.GetString(10)), Session("usverr")) > 0 Or InStr(1, Trim(reader3.GetString(11)), Session("usverr")) > 0 Then

                                                Session("nfnfg") = CInt(ChisloModif)

                                            Else

                                                Session("nfnfg") = 0

                                            End If

                                        End While
                                    Else
                                        Console.WriteLine("No rows found.")
                                    End If
                                    reader3.Close()
                                    connection3.Close()

                                Finally
                                End Try

                            End Using

                        End If

                        ' Unconditional redirect to the bare page, as in the other two kinds.
                        Response.Redirect("Default.aspx")
                    End If

                End If

            End If
            ''''''''''''''''''''''''''''''''''''''''

            If DropDownList1.SelectedValue = "" Then
                ' When DropDownList1 has no selection, for instance because all three kinds were
                ' removed, the card id is cleared. A URL with a query string is then sent back to
                ' the bare page, so link ids are dropped rather than stored.
                Session("nini") = 0
                ' Request.Url.Query includes the leading "?", so it is empty only when the URL has
                ' no query string.
                If Request.Url.Query <> "" Then Response.Redirect("Default.aspx")
            End If

            ' Session("filter") restores DropDownList3's status filter on the first GET. An
            ' unknown value leaves the list's default selection.
            ser = Session("filter")
            If IsPostBack = False Then
                If ser = "Все" Or ser = "Не исполненные" Or ser = "На контроле" Or ser = "Исполненные" Then
                    DropDownList3.SelectedValue = ser
                End If
            End If
            ' An empty or missing Session("serr") means no search text, and the status filter in
            ' DropDownList3 chooses the WHERE clause. A non-empty value switches to the search
            ' queries in the Else branch, which ignore DropDownList3. This method sets only the
            ' command text of the three data sources; @bassa, @uusa, @adda and @serch get no
            ' values here.
            If Session("serr") = "" Then

                ' Each status block picks one of three variants. viv False filters only by
                ' organisation. viv True with IspolYes False also requires @uusa or @adda in
                ' pop1..pop5. IspolYes True further adds the otvall lists and the per-table person
                ' columns, the same columns the link checks above compare.
                If DropDownList3.SelectedValue = "Все" Then

                    If viv = False Then

                        ' Every query adds three computed columns. datt and dkk (or dsk) format
                        ' dates with CONVERT style 104, dd.mm.yyyy. nmm converts nmestonah to a
                        ' bigint, using at most the first 18 characters, and only when ISNUMERIC
                        ' accepts the text and it holds just '-', '+', spaces and digits.
                        ' Otherwise the CASE yields '', which CONVERT turns into 0: "12" gives 12,
                        ' "12-А" gives 0.
                        SqlDataSource1.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC"

                        SqlDataSource2.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC"

                        SqlDataSource3.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC"

                    Else
                        ' IspolYes False limits every kind to rows where @uusa or @adda appears in
                        ' pop1..pop5.
                        If IspolYes = False Then

                            SqlDataSource1.SelectCommand =
                        "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"

                            SqlDataSource2.SelectCommand =
                        "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                            SqlDataSource3.SelectCommand =
                        "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                        Else

                            ' This variant wraps both sides in commas. otvall "ab, cd" becomes ",
                            ' ab, cd," and the user "cd" becomes ", cd,", which LIKE finds; a user
                            ' "c" becomes ", c," and is not found, so only whole list entries
                            ' match. A NULL otvall makes the concatenation NULL and the test false
                            ' under the default CONCAT_NULL_YIELDS_NULL setting.
                            SqlDataSource1.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"

                            ' For [is], the wider variant adds only Otprav and Ispol, matching the
                            ' outgoing link check, which has no otvall columns.
                            SqlDataSource2.SelectCommand =
                        "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                            ' For vnu, the wider variant adds the otvall lists plus poluch, Otprav
                            ' and Ispol, matching the internal link check.
                            SqlDataSource3.SelectCommand =
                        "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                        End If

                    End If

                End If

                ' "Не исполненные" requires dsnk0 in vx, or datisp0 in [is] and vnu, to equal ''.
                ' A NULL there matches neither = '' nor <> '', so such rows appear only under
                ' "Все" and "На контроле".
                If DropDownList3.SelectedValue = "Не исполненные" Then


                    If viv = False Then

                        SqlDataSource1.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC"

                        SqlDataSource2.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"

                        SqlDataSource3.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"

                    Else
                        If IspolYes = False Then

                            SqlDataSource1.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"


                            SqlDataSource2.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"


                            SqlDataSource3.SelectCommand =
                        "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                        Else

                            SqlDataSource1.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"

                            SqlDataSource2.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                            SqlDataSource3.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        End If

                    End If

                End If

                ' "На контроле" selects rows whose bit ktr (vx) or kon ([is] and vnu) is 1, the
                ' same flag the cards show as "Да".
                If DropDownList3.SelectedValue = "На контроле" Then

                    If viv = False Then

                        SqlDataSource1.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC"

                        SqlDataSource2.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"

                        SqlDataSource3.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"

                    Else
                        If IspolYes = False Then

                            SqlDataSource1.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"

                            SqlDataSource2.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                            SqlDataSource3.SelectCommand =
                        "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        Else

                            SqlDataSource1.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"

                            SqlDataSource2.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                            SqlDataSource3.SelectCommand =
                "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                        End If

                    End If

                End If

                ' "Исполненные" is the complement of "Не исполненные" on non-NULL values: dsnk0 or
                ' datisp0 must differ from ''.
                If DropDownList3.SelectedValue = "Исполненные" Then


                    If viv = False Then

                        SqlDataSource1.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa ORDER BY nom DESC"

                        SqlDataSource2.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"

                        SqlDataSource3.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"

                    Else
                        If IspolYes = False Then

                            SqlDataSource1.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"

                            SqlDataSource2.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                            SqlDataSource3.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                        Else

                            SqlDataSource1.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"

                            SqlDataSource2.SelectCommand =
                            "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                            SqlDataSource3.SelectCommand =
                "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"


                        End If

                    End If

                End If
            Else

                ' Search mode. @serch is matched as a substring, LIKE '%'+@serch+'%', against a
                ' fixed list of columns per table. It is combined with the organisation and, when
                ' viv is True, the same person filters as above. Any % or _ inside @serch acts as
                ' a LIKE wildcard.
                If viv = False Then

                    SqlDataSource1.SelectCommand =
                     "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dkk0] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') ORDER BY nom DESC"

                    ' The [is] search also covers blank, namdok, nvxpol and doppol1..doppol4; the
                    ' vnu search covers dapo0 and poluch.
                    SqlDataSource2.SelectCommand =
                "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [blank] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') ORDER BY nomis DESC"

                    SqlDataSource3.SelectCommand =
             "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') ORDER BY nomis DESC"

                Else

                    ' Search with viv True: the substring test must hold and the user must also
                    ' pass the person filter chosen by IspolYes.
                    If IspolYes = False Then

                        SqlDataSource1.SelectCommand =
                    "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dkk0] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"

                        SqlDataSource2.SelectCommand =
                    "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [blank] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                        SqlDataSource3.SelectCommand =
                    "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"

                    Else

                        ' IspolYes True combines the search with the wider person filter,
                        ' including the comma-wrapped otvall match.
                        SqlDataSource1.SelectCommand =
                     "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dkk0] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"

                        SqlDataSource2.SelectCommand =
                    "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [blank] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                        SqlDataSource3.SelectCommand =
                    "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                    End If

                End If
            End If


        Else

            ' Logged-out branch. The three session names get the "не задан" placeholder, replacing
            ' any earlier user's names in those keys.
            Page.Title = "Вход не выполнен"
            Session("uus") = "не задан"
            Session("aab") = "не задан"
            Session("aad") = "не задан"

            Panel1.Visible = True
            Panel10.Visible = True
            Panel2.Visible = False

        End If
        ' Column 1 of each grid sorts on nmm when the kind's rekv prefix and suffix are both
        ' empty; otherwise it sorts on the text nmestonah. nmm gives numeric order, putting "9"
        ' before "12", whereas text order puts "12" first. pred1/pos1 belong to GridView1,
        ' pred2/pos2 to GridView2 and pred3/pos3 to GridView3. When not logged in they are all
        ' empty, so every grid uses nmm.
        If Len(Trim(pred1)) = 0 And Len(Trim(pos1)) = 0 Then GridView1.Columns(1).SortExpression = "nmm" Else GridView1.Columns(1).SortExpression = "nmestonah"
        If Len(Trim(pred2)) = 0 And Len(Trim(pos2)) = 0 Then GridView2.Columns(1).SortExpression = "nmm" Else GridView2.Columns(1).SortExpression = "nmestonah"
        If Len(Trim(pred3)) = 0 And Len(Trim(pos3)) = 0 Then GridView3.Columns(1).SortExpression = "nmm" Else GridView3.Columns(1).SortExpression = "nmestonah"

        ' Only the grid of the selected kind is shown and bound; the other two stay hidden and are
        ' not bound.
        If DropDownList1.SelectedValue = "Входящие" Then
            GridView1.Visible = True
            GridView2.Visible = False
            GridView3.Visible = False
            ' The sort and page saved by GridSorted and GridPaged are restored on the first GET,
            ' which includes the page reached by every Redirect above. Session("sese") holds the
            ' sort expression, and a missing one has Len 0. Session("dese") holds the
            ' SortDirection as a number, 0 ascending and 1 descending.
            If IsPostBack = False Then
                If Len(Session("sese")) > 1 Then
                    ' GridView.Sort raises Sorted, so GridSorted runs here. Because this is not a
                    ' postback, it leaves Session("pepe") alone, and the page index set next still
                    ' comes from the saved value.
                    GridView1.Sort(Session("sese"), CInt(Session("dese")))
                End If
                ' pepe is stored one-based, so 0 or a missing key means no saved page, while pepe
                ' 3 reopens PageIndex 2.
                If Session("pepe") > 0 Then
                    GridView1.PageIndex = Session("pepe") - 1
                End If
            End If
            ' DataBind runs the SelectCommand chosen above for this grid's data source.
            GridView1.DataBind()
        End If
        If DropDownList1.SelectedValue = "Исходящие" Then
            GridView1.Visible = False
            GridView2.Visible = True
            GridView3.Visible = False
            If IsPostBack = False Then
                If Len(Session("sese")) > 1 Then
                    GridView2.Sort(Session("sese"), CInt(Session("dese")))
                End If
                If Session("pepe") > 0 Then
                    GridView2.PageIndex = Session("pepe") - 1
                End If
            End If
            GridView2.DataBind()
        End If
        If DropDownList1.SelectedValue = "Внутренние" Then
            GridView1.Visible = False
            GridView2.Visible = False
            GridView3.Visible = True
            If IsPostBack = False Then
                If Len(Session("sese")) > 1 Then
                    GridView3.Sort(Session("sese"), CInt(Session("dese")))
                End If
                If Session("pepe") > 0 Then
                    GridView3.PageIndex = Session("pepe") - 1
                End If
            End If
            GridView3.DataBind()
        End If

        ' With no kind selected, all three grids are hidden, and none of the bindings above took
        ' place.
        If DropDownList1.SelectedValue = "" Then
            GridView1.Visible = False
            GridView2.Visible = False
            GridView3.Visible = False
        End If


    End Sub

    ''' <summary>
    ''' The file buttons: sends the file whose path the button shows after "Открыть файл " as a
    ''' download.
    ''' </summary>
    Protected Sub OpenFile(sender As Object, e As EventArgs)
        ' Mid starts right after the prefix. "Открыть файл " is 13 characters, so for "Открыть
        ' файл C:\docs\a.pdf" Mid from position 14 yields "C:\docs\a.pdf". The button text is the
        ' only source of the path, so a button handled here must carry exactly this prefix.
        Dim put As String = Trim(Mid(CType(sender, Button).Text, Len("Открыть файл ") + 1))
        ' Response.Clear discards page output buffered so far, so the response carries only the
        ' file.
        Response.Clear()
        ' octet-stream with an attachment disposition makes the browser download the file rather
        ' than display it.
        Response.ContentType = "application/octet-stream"
        ' The suggested name is the last path segment, so "C:\docs\a.pdf" is offered as "a.pdf".
        Response.AddHeader("Content-Disposition", "attachment; filename=" & IO.Path.GetFileName(put))
        ' GetFullPath resolves a relative path against the process's current directory, not the
        ' site root, and WriteFile then sends that file.
        Response.WriteFile(IO.Path.GetFullPath(put))
        ' Response.End stops the request after the file, so no page markup is appended.
        Response.End()
    End Sub

    ''' <summary>
    ''' Sorting a grid stores its sort and, when the user sorts, the page it leaves the grid on;
    ''' paging it stores its page: Page_Load restores both after the redirect that opens a card.
    ''' </summary>
    Protected Sub GridSorted(sender As Object, e As EventArgs)
        ' sender is typed Object, so SortExpression, SortDirection and PageIndex are resolved at
        ' run time on whichever grid raised the event. Any grid wired to this handler writes the
        ' same three session keys.
        Session("sese") = sender.SortExpression
        Session("dese") = sender.SortDirection
        ' The IsPostBack test stops the restore call in Page_Load, which also raises Sorted, from
        ' replacing the saved page.
        If IsPostBack Then Session("pepe") = sender.PageIndex + 1
    End Sub

    Protected Sub GridPaged(sender As Object, e As EventArgs)
        ' PageIndex + 1 keeps 0 free to mean no saved page: the first page is stored as 1 and the
        ' third as 3.
        Session("pepe") = sender.PageIndex + 1
    End Sub

    ''' <summary>
    ''' The connection string of that name from Web.config's connectionStrings, or Nothing when
    ''' there is none.
    ''' </summary>
    Function GetConnectionStringByName(ByVal name As String) As String
        ' ConfigurationManager.ConnectionStrings returns Nothing for a name that has no entry.
        Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(name)
        ' Returning Nothing still lets a SqlConnection be created, but its Open then fails. Every
        ' query in Page_Load passes "DefaultConnection", so all of them depend on that entry.
        If settings Is Nothing Then Return Nothing
        Return settings.ConnectionString
    End Function

End Class
