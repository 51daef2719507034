' Rebuilds the three document grids on this page when the status filter in DropDownList3 changes.
' The handler first uses one SqlConnection to read the current user's row from login9, then the
' row of that user's parent node, then the rekv value for DropDownList2's selection. It leaves the
' results in the session keys "aab", "aad", "vivas", "vivasisp" and "baas". The viv and ispolyes
' flags pick one of three access levels, and the filter value picks a status condition. Together
' they fix the SELECT text put into SqlDataSource1 (table vx), SqlDataSource2 (is) and
' SqlDataSource3 (vnu), after which the three GridViews are rebound and the chosen filter is kept
' in Session("filter").
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class _Default
    Inherits System.Web.UI.Page

	''' <summary>
	''' Every run overwrites the session keys below before any grid is rebound. A database error in
	''' any of the three lookups throws out of the handler before any SelectCommand is changed or
	''' any grid is rebound.
	''' </summary>
	Protected Sub DropDownList3_SelectedIndexChanged(sender As Object, e As EventArgs)

		' Fallback for parent when no login9 row matches the user. It is still passed as @uzel to
		' the second lookup, which then finds a row only if some login9 row has [key] equal to
		' this exact text.
		Dim parent As String = "не задан"
		' Every filter block tests vivas first. When vivas is False, all rows of the organisation
		' are shown whatever vivasisp holds, so vivasisp only matters when vivas is True.
		Dim vivas As Boolean = True
		Dim vivasisp As Boolean = True
		' baas starts at 1 and goes into Session before any query. Session("baas") therefore holds
		' 1 whenever the rekv lookup finds no row for DropDownList2's value, and a found row
		' replaces it with that row's nn.
		Dim baas As Decimal = 1
		Session("baas") = baas
		' serr is cleared on every filter change; nothing else in this handler writes it.
		Session("serr") = ""


		' The SelectCommand assignments further down also sit inside this block, but they need no
		' open connection, since they only store text on the data sources.
		Using connection As New SqlConnection(
   GetConnectionStringByName("DefaultConnection"))
			' Looks up the signed-in user by Session("usverr"). If several rows match, the values
			' of the last row win. If none matches, parent stays "не задан" and vivas and vivasisp stay
			' True. That user then gets the widest per-user filter, not the whole organisation.
			' GetString and GetBoolean throw on NULL, so parent, viv and ispolyes must not be
			' NULL.
			Dim command As New SqlCommand("SELECT parent, viv, ispolyes FROM login9 where text = @usverr;", connection)
			' Convert.ToString turns a missing Session("usverr") into an empty string, not
			' Nothing. The query still runs and then matches only login9 rows whose text is empty.
			command.Parameters.AddWithValue("@usverr", Convert.ToString(Session("usverr")))
			connection.Open()
			Dim reader As SqlDataReader = command.ExecuteReader()
			' HasRows only decides whether "No rows found." is logged; the While loop alone would
			' read the same rows.
			If reader.HasRows Then

				While reader.Read()
					' Console output goes to the process console, not into the rendered page, so
					' these WriteLine calls do not change what the user sees.
					Console.WriteLine(reader.GetString(0) &
						vbTab & reader.GetBoolean(1) & vbTab & reader.GetBoolean(2))
					'11.11.2022
					Session("aab") = reader.GetString(0)
					' Session("aab") and parent both get column 0, and parent becomes the @uzel
					' key of the next lookup.
					parent = reader.GetString(0)
					vivas = reader.GetBoolean(1)
					vivasisp = reader.GetBoolean(2)

					' The session flags are written only when a row is found. With no match they
					' keep whatever an earlier request stored, while the local vivas and vivasisp
					' fall back to True, so the session and the grids can disagree.
					Session("vivas") = reader.GetBoolean(1)
					Session("vivasisp") = reader.GetBoolean(2)
				End While
			Else
				Console.WriteLine("No rows found.")
			End If
			' The reader must be closed before the next ExecuteReader on this connection. A
			' SqlConnection without multiple active result sets allows only one open reader at a
			' time.
			reader.Close()

			' Looks for the node whose [key] equals the user's parent value and whose own parent
			' is the literal '0_'. If the user's parent is not such a top-level node, or the user
			' was not found, nothing matches.
			command = New SqlCommand("SELECT text, parent FROM login9 where [key] = @uzel and parent = '0_' ;", connection)
			command.Parameters.AddWithValue("@uzel", parent)
			reader = command.ExecuteReader()
			If reader.HasRows Then

				' Only the text column is kept. With several matches the last row read sets
				' Session("aad"). With none, Session("aad") keeps its earlier value, because,
				' unlike "serr", it is not cleared at the top.
				While reader.Read()
					' GetString(1) never sees NULL here, since the WHERE clause fixes parent to
					' '0_'.
					Console.WriteLine(reader.GetString(0) _
						& vbTab & reader.GetString(1))
					'11.11.2022
					Session("aad") = reader.GetString(0)


				End While
			Else
				Console.WriteLine("No rows found.")
			End If
			' Closed for the same one-open-reader rule before the rekv query starts.
			reader.Close()

			' Maps the name selected in DropDownList2 to the nn value of the rekv row with that
			' naim.
			command = New SqlCommand("SELECT nn FROM rekv where naim=@naim;", connection)
			' With nothing selected in DropDownList2, SelectedValue is an empty string, so only a
			' rekv row whose naim is empty can match.
			command.Parameters.AddWithValue("@naim", DropDownList2.SelectedValue)

			reader = command.ExecuteReader()
			If reader.HasRows Then

				While reader.Read()
					' nn must come back as a decimal value, otherwise GetDecimal throws
					' InvalidCastException; a NULL nn also throws. If several rows match, the last
					' one read sets Session("baas").
					Console.WriteLine(reader.GetDecimal(0))
					'11.11.2022
					Session("baas") = reader.GetDecimal(0)

				End While
			Else
				Console.WriteLine("No rows found.")
			End If
			reader.Close()

			' Closed once the three lookups are done, since from here on only SQL text is built.
			' The End Using later disposes the already closed connection without error.
			connection.Close()
			' The four filter blocks compare SelectedValue with exact literals. A value that
			' matches none of them leaves all three SelectCommands as they were, and the grids are
			' rebound with the old text. The literals differ, so at most one block runs even
			' though each is a separate If.
			If DropDownList3.SelectedValue = "Все" Then
				' vivas = False means no per-user restriction: every row whose org equals @bassa is
				' shown. @bassa, @uusa and @adda are only placeholders in the text. No values are
				' bound in this method, so each data source must declare parameters with these
				' names or binding fails.
				If vivas = False Then
					' Every command adds computed columns to each row. datt and dkk (dsk in the
					' other two tables) are dates in CONVERT style 104, dd.mm.yyyy, and nmm is
					' nmestonah as bigint. nmestonah is converted only when ISNUMERIC accepts it
					' and it holds nothing but digits, spaces, '+' and '-'. For example, '00123'
					' gives 123, while '12.5' or '1e3' pass ISNUMERIC but fail the LIKE test and
					' fall to ''.
					SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= " & "@bassa" & " ORDER BY nom DESC"
					' SUBSTRING keeps at most 18 characters, and 18 digits stay below the bigint
					' limit of 9223372036854775807, so the conversion cannot overflow. A 20-digit
					' number is cut to its first 18 digits rather than rejected. The '' of the
					' ELSE branch converts to 0, so non-numeric nmestonah values come out as 0 in
					' nmm.
					SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= " & "@bassa" & " ORDER BY nomis DESC"
					' SqlDataSource2 and SqlDataSource3 share the dsk0 date and the nomis order.
					' vx on SqlDataSource1 uses dkk0 and nom instead. Every grid lists the highest
					' number first.
					SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= " & "@bassa" & " ORDER BY nomis DESC"
				Else
					' vivas = True with vivasisp = False narrows the rows to those where the user
					' (@uusa) or the user's unit (@adda) stands in one of pop1..pop5.
					If vivasisp = False Then
						' The OR group is in parentheses so the org test applies to every
						' alternative. Without them, AND would bind only to the first equality,
						' and pop matches from other organisations would leak in.
						SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nom DESC"
						SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nomis DESC"
						' The same ten-way pop test is used for all three tables, so each of vx,
						' is and vnu must have pop1 to pop5 columns.
						SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nomis DESC"
					Else
						' For vivasisp = True the otvall lists are matched by whole items. Both sides
						' are wrapped as ", " + list + ",", so with otvall = 'A12, B7' and @uusa =
						' 'B7' the test is ', A12, B7,' LIKE '%, B7,%', which matches, while @uusa
						' = 'B' does not. Items must be separated by exactly a comma and one
						' space, so 'A12,B7' never matches 'B7'. Under the default
						' null-concatenation setting a NULL otvall column never matches.
						SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or (', '+[otvall]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or [Pol]= " & "@uusa" & " or [Dop6]= " & "@uusa" & ") ORDER BY nom DESC"
						' For the is table, this level adds only Otprav and Ispol to the pop test.
						' Unlike vx and vnu, it has no otvall list match.
						SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or [Otprav]= " & "@uusa" & " or [Ispol]= " & "@uusa" & ") ORDER BY nomis DESC"
						' vnu combines both: the four otvall list matches as in vx, plus poluch,
						' Otprav and Ispol, where vx uses Pol and Dop6.
						SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or (', '+[otvall]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or [poluch]= " & "@uusa" & " or [Otprav]= " & "@uusa" & " or [Ispol]= " & "@uusa" & ") ORDER BY nomis DESC"

					End If

				End If

			End If


			' Only vx rows with an empty dsnk0 and is or vnu rows with an empty datisp0 pass this
			' status condition. Because the test compares with '', a NULL in these columns matches
			' neither this filter nor "Исполненные".
			If DropDownList3.SelectedValue = "Не исполненные" Then
				' The access levels repeat exactly as under "Все"; only the leading status
				' condition differs.
				If vivas = False Then
					SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= " & "@bassa" & " ORDER BY nom DESC"
					SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= " & "@bassa" & " ORDER BY nomis DESC"
					SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= " & "@bassa" & " ORDER BY nomis DESC"
				Else
					' The pop test here must stay identical to the one under "Все", otherwise the
					' same user would see different rows per filter.
					If vivasisp = False Then
						SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nom DESC"
						SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nomis DESC"
						SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nomis DESC"
					Else
						' Any change to the access rules has to be repeated in all 36 command
						' strings, 12 per access level: four filters times three tables.
						SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or (', '+[otvall]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or [Pol]= " & "@uusa" & " or [Dop6]= " & "@uusa" & ") ORDER BY nom DESC"
						SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or [Otprav]= " & "@uusa" & " or [Ispol]= " & "@uusa" & ") ORDER BY nomis DESC"
						SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or (', '+[otvall]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or [poluch]= " & "@uusa" & " or [Otprav]= " & "@uusa" & " or [Ispol]= " & "@uusa" & ") ORDER BY nomis DESC"
					End If
				End If
			End If

			' vx is tested with ktr = 1, and is and vnu with kon = 1. A NULL or any other value
			' excludes the row.
			If DropDownList3.SelectedValue = "На контроле" Then
				If vivas = False Then
					SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= " & "@bassa" & " ORDER BY nom DESC"
					SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= " & "@bassa" & " ORDER BY nomis DESC"
					SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= " & "@bassa" & " ORDER BY nomis DESC"
				Else
					' As in the other filters, this level narrows the kon or ktr rows further to
					' those naming the user or the user's unit in pop1 to pop5.
					If vivasisp = False Then
						SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nom DESC"
						SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nomis DESC"
						SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nomis DESC"
					Else
						' Same extra matches as the vivasisp = True level under "Все": otvall
						' lists, Pol and Dop6 for vx.
						SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or (', '+[otvall]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or [Pol]= " & "@uusa" & " or [Dop6]= " & "@uusa" & ") ORDER BY nom DESC"
						SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or [Otprav]= " & "@uusa" & " or [Ispol]= " & "@uusa" & ") ORDER BY nomis DESC"
						SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or (', '+[otvall]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or [poluch]= " & "@uusa" & " or [Otprav]= " & "@uusa" & " or [Ispol]= " & "@uusa" & ") ORDER BY nomis DESC"
					End If
				End If
			End If

			' For non-NULL values this is the exact opposite of "Не исполненные", using <>'' on
			' the same dsnk0 and datisp0 columns.
			If DropDownList3.SelectedValue = "Исполненные" Then
				If vivas = False Then
					SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= " & "@bassa" & " ORDER BY nom DESC"
					SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= " & "@bassa" & " ORDER BY nomis DESC"
					SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= " & "@bassa" & " ORDER BY nomis DESC"
				Else
					' Rows with a NULL dsnk0 or datisp0 are left out here as well, whatever the
					' access level.
					If vivasisp = False Then
						SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nom DESC"
						SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nomis DESC"
						SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & ") ORDER BY nomis DESC"
					Else
						' The otvall tests here rely on the same comma-and-space list format as
						' under "Все".
						SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or (', '+[otvall]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or [Pol]= " & "@uusa" & " or [Dop6]= " & "@uusa" & ") ORDER BY nom DESC"
						SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or [Otprav]= " & "@uusa" & " or [Ispol]= " & "@uusa" & ") ORDER BY nomis DESC"
						SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= " & "@bassa" & " and ([pop1]= " & "@uusa" & " or [pop2]= " & "@uusa" & " or [pop3]= " & "@uusa" & " or [pop4]= " & "@uusa" & " or [pop5]= " & "@uusa" & " or [pop1]= " & "@adda" & " or [pop2]= " & "@adda" & " or [pop3]= " & "@adda" & " or [pop4]= " & "@adda" & " or [pop5]= " & "@adda" & " or (', '+[otvall]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+" & "@uusa" & "+',')+'%' or [poluch]= " & "@uusa" & " or [Otprav]= " & "@uusa" & " or [Ispol]= " & "@uusa" & ") ORDER BY nomis DESC"

					End If
				End If
			End If

		End Using
		' Rebinding runs the SelectCommand text just set. Without these calls the grids keep the
		' rows of the previous command until their next bind.
		GridView1.DataBind()
		GridView2.DataBind()
		' The three grids are bound one after another, so a failing bind on an earlier grid leaves
		' the later grids unbound with their old rows.
		GridView3.DataBind()

		' Stored only after all three binds succeed. An exception in any bind leaves the previous
		' filter in Session("filter").
		Session("filter") = DropDownList3.SelectedValue

	End Sub


End Class
