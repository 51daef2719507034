' Handles a change of the folder selection on a page that lists records from three tables, vx, is
' and vnu, each in its own grid. The handler first shows one grid and resets several session
' values. On a single connection it then reads the current user's login9 row to get a parent key
' and two access flags, looks up the login9 row keyed by that parent, and resolves a decimal from
' rekv for the name chosen in DropDownList2. It then rewrites the select text of all three data
' sources from the status chosen in DropDownList3 and the two flags, and rebinds the grids. The
' flags go both to session state and to locals. The command choice reads the locals, so it follows
' this request's lookup rather than older session values.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Windows.Forms
Imports System.Drawing.Imaging

Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The steps run in a fixed order: visibility and session resets, three lookups on one
    ''' connection, choice of select text, then DataBind. The select text depends on the flags the
    ''' lookups produce, so the lookups must come first.
    ''' </summary>
    Protected Sub DropDownList1_SelectedIndexChanged(sender As Object, e As EventArgs)

        ' One command variable and one reader variable serve all three lookups. With SqlClient's
        ' default settings a connection allows only one open reader, so each reader is closed
        ' before the next ExecuteReader.
        Dim comm1 As SqlCommand
        Dim reader1 As SqlDataReader


        ' nini is zeroed here and again at the end together with pepe, so it is 0 after the
        ' handler whichever branches ran.
        Session("nini") = 0

        ' The three checks are independent. A folder value matching none of the three strings
        ' leaves grid visibility as the previous request set it.
        If DropDownList1.SelectedValue = "Входящие" Then
            GridView1.Visible = True
            GridView2.Visible = False
            GridView3.Visible = False
        End If

        If DropDownList1.SelectedValue = "Исходящие" Then
            GridView1.Visible = False
            GridView2.Visible = True
            GridView3.Visible = False
        End If

        If DropDownList1.SelectedValue = "Внутренние" Then
            GridView1.Visible = False
            GridView2.Visible = False
            GridView3.Visible = True
        End If

        ' These session entries are reset on every folder change: dese becomes 1, while sese and
        ' serr become empty strings.
        Session("sese") = ""
        Session("dese") = 1
        Session("serr") = ""
        ' Panel3 is shown and Panels 4 to 6 are hidden whichever folder was picked.
        Panel3.Visible = True
        Panel4.Visible = False
        Panel5.Visible = False
        Panel6.Visible = False
        Dim baas As Decimal
        ' These are the defaults when the login9 lookup finds no row. parent keeps this
        ' placeholder and both flags stay True. True for both selects the widest per-user filter
        ' below, not the organisation-wide one.
        Dim parent As String = "не задан"
        Dim vivas As Boolean = True
        Dim vivasisp As Boolean = True

        ' baas starts at 1 and is written to session at once, so Session("baas") is 1 whenever the
        ' rekv lookup finds no row.
        baas = 1
        Session("baas") = baas

        ' The Using block disposes the connection even if a query throws. In that case no select
        ' command is changed and the grids are not rebound.
        Using conn1 = New SqlConnection(GetConnectionStringByName("DefaultConnection"))
            ' The user is found by the text column. The query returns parent plus the two flags
            ' viv and ispolyes, read into vivas and vivasisp.
            comm1 = New SqlCommand("SELECT parent, viv, ispolyes FROM login9 where text = @usverr;", conn1)
            ' Convert.ToString turns a missing session entry into an empty string, so the query
            ' then matches only rows whose text is empty.
            comm1.Parameters.AddWithValue("@usverr", Convert.ToString(Session("usverr")))
            conn1.Open()
            reader1 = comm1.ExecuteReader
            ' HasRows only decides which console line is written; the read loop would simply not
            ' run on an empty result.
            If reader1.HasRows Then
                ' If several login9 rows share the same text, each pass overwrites the values, so
                ' the last row read wins. GetString and GetBoolean throw on a NULL column, and
                ' that aborts the whole handler.
                While reader1.Read()
                    Console.WriteLine(reader1.GetString(0) & vbTab & reader1.GetBoolean(1) & vbTab & reader1.GetBoolean(2))
                    Session("aab") = reader1.GetString(0)
                    parent = reader1.GetString(0)
                    vivas = reader1.GetBoolean(1)
                    vivasisp = reader1.GetBoolean(2)
                    ' The session copies of the flags are written only when a row is found. With
                    ' no row they keep what an earlier request stored, while the locals fall back
                    ' to True.
                    Session("vivas") = reader1.GetBoolean(1)
                    Session("vivasisp") = reader1.GetBoolean(2)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader1.Close()


            ' This finds the login9 row whose key equals the user's parent and whose own parent is
            ' the literal '0_'. Its text goes to Session("aad"). With no match, Session("aad")
            ' keeps its earlier value.
            comm1 = New SqlCommand("SELECT text, parent FROM login9 where [key] = @key and parent = '0_' ;", conn1)
            ' parent may still hold the placeholder default when the first lookup found nothing,
            ' and it is passed unchanged.
            comm1.Parameters.AddWithValue("@key", parent)
            reader1 = comm1.ExecuteReader
            If reader1.HasRows Then
                While reader1.Read()
                    Console.WriteLine(reader1.GetString(0) & vbTab & reader1.GetString(1))
                    Session("aad") = reader1.GetString(0)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader1.Close()


            ' This resolves nn for the name currently selected in DropDownList2. The last matching
            ' row wins, and GetDecimal needs the column to be a decimal type.
            comm1 = New SqlCommand("SELECT nn FROM rekv where naim=@naim;", conn1)
            comm1.Parameters.AddWithValue("@naim", DropDownList2.SelectedValue)
            reader1 = comm1.ExecuteReader
            If reader1.HasRows Then
                While reader1.Read()
                    Console.WriteLine(reader1.GetDecimal(0))
                    Session("baas") = reader1.GetDecimal(0)
                End While
            Else
                Console.WriteLine("No rows found.")
            End If
            reader1.Close()
            ' Nothing after this point uses conn1. The assignments below only replace command
            ' text, and each SqlDataSource queries through its own connection when its grid binds.
            conn1.Close()

            ' Each status option builds three access tiers. When vivas is False, every row of the
            ' organisation @bassa is listed. When vivas is True and vivasisp is False, only rows naming
            ' @uusa or @adda in pop1 to pop5 are listed. When both are True, the user's own
            ' columns are added as well. If the status value matches none of the four options, the
            ' data sources keep the command text they already had.
            If DropDownList3.SelectedValue = "Все" Then
                ' Under "Все" no status test is added, so rows are limited only by org and, in the
                ' per-user tiers, by the name columns. @bassa, @uusa and @adda are not bound in
                ' this method.
                If vivas = False Then

                    ' Every command adds the same derived columns. datt0 and dkk0 are formatted
                    ' with SQL Server style 104, which is day.month.year with a four-digit year.
                    ' nmm is a bigint taken from nmestonah. nmestonah is converted only if
                    ' ISNUMERIC accepts it and it holds nothing but digits, spaces, plus and minus
                    ' signs. Only its first 18 characters are used, which keeps any all-digit
                    ' value below the bigint maximum of 9,223,372,036,854,775,807. For example
                    ' '00123' gives 123. '1.5' passes ISNUMERIC but fails the character test, so
                    ' it becomes the empty string, which CONVERT turns into 0.
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC"
                    ' The tables use different column names. vx formats dkk0 and sorts by nom,
                    ' while is and vnu format dsk0 and sort by nomis. All sort in descending
                    ' order, so the highest number comes first.
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC"
                Else

                    If vivasisp = False Then
                        ' In this tier the user name @uusa and the second value @adda are each
                        ' compared with all five pop columns, giving ten equality tests joined by
                        ' OR inside one bracket. The bracket keeps the org test applying to all of
                        ' them.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    Else
                        ' Each otvall column is treated as a list separated by a comma and a
                        ' space. Wrapping both the column and @uusa in ', ' and ',' makes the name
                        ' match only a whole entry. For otvall = 'x, yz' the text becomes ', x,
                        ' yz,', which contains ', yz,' but not ', y,'. An entry written without
                        ' the space, as in 'x,yz', is not found. A NULL list makes the
                        ' concatenation NULL, so that test never matches. vx also admits rows
                        ' where Pol or Dop6 equals the user.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                        ' For the is table the widest tier adds only Otprav and Ispol to the pop
                        ' tests and has no otvall list checks.
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        ' vnu's widest tier combines both sets: the four otvall list tests plus
                        ' poluch, Otprav and Ispol.
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                    End If
                End If
            End If

            ' The status test differs per table: vx checks dsnk0, while is and vnu check datisp0,
            ' and an empty string marks an item not yet done. Rows where that column is NULL
            ' satisfy neither = '' nor <> '', so they appear only under "Все".
            If DropDownList3.SelectedValue = "Не исполненные" Then


                If vivas = False Then

                    ' The three access tiers repeat the pattern of the "Все" block, with the
                    ' status test placed before the org test and joined by AND.
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC"
                Else

                    If vivasisp = False Then
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    Else
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                    End If

                End If
            End If




            ' The control status compares flag columns with 1: ktr in vx, kon in is and vnu. A
            ' NULL or 0 in that column leaves the row out.
            If DropDownList3.SelectedValue = "На контроле" Then


                If vivas = False Then
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC"
                Else

                    If vivasisp = False Then
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    Else
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                    End If
                End If
            End If

            ' This is the opposite of "Не исполненные": the same columns must be non-empty.
            ' Between them the two options cover every row whose status column is not NULL.
            If DropDownList3.SelectedValue = "Исполненные" Then

                If vivas = False Then

                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa ORDER BY nom DESC"
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC"
                Else

                    If vivasisp = False Then
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                    Else
                        ' The widest tier for executed items uses the same per-table extra columns
                        ' as in the other status options, so a change to one tier's columns must
                        ' be repeated in all four status blocks.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"

                    End If
                End If
            End If

        End Using

        ' All three grids are rebound, hidden ones included, and each runs its data source's newly
        ' assigned select. This must follow the assignments above, because DataBind uses the
        ' command text in place when it is called.
        GridView1.DataBind()
        GridView2.DataBind()
        GridView3.DataBind()

        ' The folder just displayed is saved under jura0 after binding. nini and pepe are zeroed
        ' after it.
        Session("jura0") = DropDownList1.SelectedValue
        Session("nini") = 0
        Session("pepe") = 0

    End Sub
End Class
