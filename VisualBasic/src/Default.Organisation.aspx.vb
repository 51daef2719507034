' Rebuilds three filtered record lists each time the organisation selection changes. The handler
' first resets a group of per-user Session values. On one connection it then reads three things in
' turn, saving each in Session: the current user's login9 row (parent, viv, ispolyes), the login9
' row keyed by that parent under '0_', and the rekv number for the chosen organisation. The two
' flags from login9, together with the status chosen in DropDownList3, then pick one of twelve
' prebuilt SELECT texts for each of SqlDataSource1, SqlDataSource2 and SqlDataSource3, which read
' tables vx, is and vnu. The grids are rebound only after all three commands are assigned, and the
' chosen organisation is written to Session last.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class _Default
    Inherits Page

    ''' <summary>
    ''' Status filter: its SelectedValue is compared with four literal captions ("Все", "Не
    ''' исполненные", "На контроле", "Исполненные") to choose which WHERE clause the three data
    ''' sources get.
    ''' </summary>
    Protected WithEvents DropDownList3 As DropDownList
    ''' <summary>
    ''' Organisation selector: its SelectedValue is the naim looked up in rekv, is stored in Session
    ''' orgaa, and its change event runs the handler below.
    ''' </summary>
    Protected WithEvents DropDownList2 As DropDownList
    Protected WithEvents GridView1 As GridView
    ''' <summary>
    ''' Data source whose SelectCommand is rewritten to read table vx, ordered by nom descending.
    ''' </summary>
    Protected WithEvents SqlDataSource1 As SqlDataSource
    Protected WithEvents GridView2 As GridView
    ''' <summary>
    ''' Data source whose SelectCommand is rewritten to read table is, ordered by nomis descending.
    ''' </summary>
    Protected WithEvents SqlDataSource2 As SqlDataSource
    Protected WithEvents GridView3 As GridView
    ''' <summary>
    ''' Data source whose SelectCommand is rewritten to read table vnu, ordered by nomis descending.
    ''' </summary>
    Protected WithEvents SqlDataSource3 As SqlDataSource

    ''' <summary>
    ''' Runs three lookups and then swaps the three SELECT texts, so anything reading Session pepe,
    ''' serr, sese, dese or baas after a change sees the reset values unless a later step overwrote
    ''' them.
    ''' </summary>
    Protected Sub DropDownList2_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' These keys get fixed starting values on every organisation change. Of them, only baas is
        ' overwritten again in this method, and only when rekv has a matching row.
        Session("pepe") = 0
        Session("serr") = ""
        Session("sese") = ""
        Session("dese") = 1
        ' Starting value for parent, kept when the user has no login9 row; it is then sent as the
        ' key in the second lookup.
        Dim parent As String = "не задан"
        Dim baas As Decimal
        Dim vivas As Boolean
        Dim vivasisp As Boolean
        ' Both flags start True, so a user with no login9 row gets the restricted view that also
        ' matches the per-table name and list columns, not the unrestricted one.
        vivas = True
        vivasisp = True
        ' Default baas of 1 is written to Session at once, so it survives when rekv has no row for
        ' the chosen organisation.
        baas = 1
        Session("baas") = baas

        ' All three lookups share this connection. Each reader is closed before the next
        ' ExecuteReader, so the commands never overlap on it.
        Using connection2 As New System.Data.SqlClient.SqlConnection(GetConnectionStringByName("DefaultConnection"))
            ' Finds the login row whose text equals the session user name; parent links it to
            ' another login9 row, and viv and ispolyes become the vivas and vivasisp flags.
            Dim command2 As New SqlCommand("SELECT parent, viv, ispolyes FROM login9 where text = @usr;", connection2)
            ' Appending "" turns a missing Session usverr into an empty string, so the parameter
            ' always has a value and simply matches no row.
            command2.Parameters.AddWithValue("@usr", CStr(Session("usverr")) & "")
            Dim reader2 As SqlDataReader
            connection2.Open()
            reader2 = command2.ExecuteReader()
            ' If several rows share the same text, each pass overwrites the values and the last
            ' row read wins. GetString and GetBoolean throw if a column is NULL, which ends the
            ' handler before any SelectCommand is changed.
            If reader2.HasRows Then
                While reader2.Read()
                    ' Console output goes to the process's standard output, not to the rendered
                    ' page.
                    Console.WriteLine(reader2.GetString(0) & vbTab & reader2.GetBoolean(1) & vbTab & reader2.GetBoolean(2))
                    ' Session aab and the local parent hold the same value; the local is what the
                    ' next query uses.
                    Session("aab") = reader2.GetString(0)
                    parent = reader2.GetString(0)
                    vivas = reader2.GetBoolean(1)
                    vivasisp = reader2.GetBoolean(2)
                    ' The flags are also kept in Session, so other requests can reuse this user's
                    ' visibility level without querying login9 again.
                    Session("vivas") = reader2.GetBoolean(1)
                    Session("vivasisp") = reader2.GetBoolean(2)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            ' The reader must be closed here, or the next ExecuteReader on the same connection
            ' would find it still open.
            reader2.Close()
            ' Looks up the login9 row whose [key] equals the user's parent and whose own parent is
            ' the literal '0_'; its text becomes Session aad.
            Dim command22 As New SqlCommand("SELECT text, parent FROM login9 where [key] = @key and parent = '0_' ;", connection2)
            ' When no login9 row was found, parent still holds its placeholder text and is sent as
            ' the key. With no match, Session aad is not written and keeps its earlier value.
            command22.Parameters.AddWithValue("@key", parent)
            Dim reader22 As SqlDataReader


            ' If several rows match, the last one read sets Session aad.
            reader22 = command22.ExecuteReader()
            If reader22.HasRows Then
                While reader22.Read()
                    Console.WriteLine(reader22.GetString(0) & vbTab & reader22.GetString(1))
                    Session("aad") = reader22.GetString(0)
                End While
            Else
                ' Only a diagnostic line is written here; Session aad is not touched on this
                ' branch.
                Console.WriteLine("No rows found.")
            End If
            ' Closed for the same reason as the first reader, before the rekv command runs.
            reader22.Close()

            ' Reads the decimal nn for the organisation whose naim equals the selected value; it
            ' replaces the default baas of 1.
            Dim command22v As New SqlCommand("SELECT nn FROM rekv where naim=@naim;", connection2)
            ' SelectedValue is an empty string when nothing is selected, which then matches only a
            ' rekv row whose naim is empty.
            command22v.Parameters.AddWithValue("@naim", DropDownList2.SelectedValue)
            Dim reader22v As SqlDataReader


            reader22v = command22v.ExecuteReader()
            If reader22v.HasRows Then
                While reader22v.Read()
                    Console.WriteLine(reader22v.GetDecimal(0))
                    ' With several matching rows, the last nn read is what remains in Session
                    ' baas.
                    Session("baas") = reader22v.GetDecimal(0)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader22v.Close()

            ' Closing here is followed by disposal at End Using; from here on the code only
            ' assigns query strings, so the connection is no longer needed.
            connection2.Close()
            ' The four status checks are separate If blocks, but the captions differ, so at most
            ' one runs; any other value leaves all three SelectCommand texts as they were. None of
            ' the texts adds parameters here, so @bassa, @uusa and @adda must resolve through each
            ' data source's own parameter list.
            If DropDownList3.SelectedValue = "Все" Then
                ' vivas False is the unrestricted view, where only the organisation filter applies.
                ' With vivas True, vivasisp chooses between matching pop1 to pop5 alone and the
                ' wider set that also checks each table's own name and list columns.
                If vivas = False Then
                    ' Every variant adds the same computed columns. datt and dkk (or dsk) are the
                    ' dates formatted with SQL Server style 104, dd.mm.yyyy. nmm turns nmestonah
                    ' into a bigint only when ISNUMERIC accepts it and it contains nothing but
                    ' digits, spaces, plus or minus. For example '00123' gives 123, while '12.5'
                    ' or '1e5' fall to '' and convert to 0. Taking at most 18 characters keeps the
                    ' number within bigint range.
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC"
                    ' The is and vnu variants format dsk0 as dsk instead of dkk0, and sort by
                    ' nomis rather than nom.
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC"
                Else
                    If vivasisp = False Then
                        ' Restricted view: a row also needs the user (@uusa) or the other value
                        ' (@adda) in any of pop1 to pop5. The OR group is wrapped in brackets so
                        ' that the org filter still applies to every branch.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    Else
                        ' Each otvall column is treated as a comma-separated list. Wrapping both
                        ' the column and the user in ', ' and ',' makes the LIKE match whole
                        ' entries only. For example, otvall 'A, BC' becomes ', A, BC,', which
                        ' contains ', BC,' for user BC but not ', B,' for user B. A NULL otvall
                        ' makes the test unknown, so that column never matches.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                        ' For table is, the wider set adds only direct equality on Otprav and
                        ' Ispol; it has no list columns.
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        ' For table vnu, the wider set combines the four otvall list tests with
                        ' equality on poluch, Otprav and Ispol.
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                    End If
                End If
            End If
            ' "Не исполненные" keeps rows whose completion column is an empty string: dsnk0 for vx
            ' and datisp0 for is and vnu. A NULL value fails the = '' test, so such rows are left
            ' out.
            If DropDownList3.SelectedValue = "Не исполненные" Then
                If vivas = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                Else
                    If vivasisp = False Then
                        ' Same pop1 to pop5 restriction as in the "Все" branch, with the
                        ' empty-completion test added in front.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    Else
                        ' Same wider vx set as in the "Все" branch, limited to rows with an empty
                        ' dsnk0.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                    End If
                End If
            End If
            ' "На контроле" tests a flag equal to 1: ktr in vx, kon in is and vnu. The rest of
            ' each clause follows the same three visibility variants.
            If DropDownList3.SelectedValue = "На контроле" Then
                If vivas = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                Else
                    If vivasisp = False Then
                        ' Restricted pop1 to pop5 match combined with the control flag.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    Else
                        ' Wider vx set combined with ktr = 1.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                    End If
                End If
            End If
            ' "Исполненные" keeps rows with a non-empty completion column. A NULL fails both = ''
            ' and <> '', so such a row appears under neither this status nor "Не исполненные",
            ' only under "Все".
            If DropDownList3.SelectedValue = "Исполненные" Then
                If vivas = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                Else
                    If vivasisp = False Then
                        ' Restricted pop1 to pop5 match combined with a non-empty completion
                        ' column.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    Else
                        ' Wider vx set limited to rows where dsnk0 is not empty.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                    End If
                End If
            End If

        End Using
        ' A grid bound to one of these data sources picks up the new SelectCommand only when it is
        ' bound again, so these calls must come after the assignments above.
        GridView1.DataBind()
        GridView2.DataBind()
        GridView3.DataBind()
        ' The organ flag is set only after the lookups and binding finish; an exception earlier in
        ' the method leaves it unchanged.
        Session("organ") = "Yes"
        ' Session orgaa keeps the selected organisation across postbacks.
        Session("orgaa") = DropDownList2.SelectedValue
    End Sub


End Class
