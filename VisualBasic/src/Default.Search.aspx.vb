' Handles the search postback of this page: SearchBase cleans the text typed in TextBox1, keeps it
' in session under "serr" and rewrites the SELECT commands of three SqlDataSource controls, one
' each for the tables vx, is and vnu. Every command keeps only rows of the organisation in @bassa
' whose listed columns contain the search text anywhere. The flags viv and IspolYes, read by
' SearchBase, choose how far rows are also limited to the user through @uusa and @adda. The
' commands only name their parameters; the data sources supply the values when they select.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.GridView
Imports System.Data.SqlDbType


Partial Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the user's search text; SearchBase trims it and then cleans it before using it.
    ''' </summary>
    Protected WithEvents TextBox1 As TextBox

    Dim viv As Boolean
    ''' <summary>
    ''' Read only when viv is True; when set, it widens the user filter to more columns per
    ''' table.
    ''' </summary>
    Dim IspolYes As Boolean
    ''' <summary>
    ''' The user's login9.nono: Page_Load looks the user's base up in usebases with it.
    ''' </summary>
    Dim nono As Decimal

    ''' <summary>
    ''' Cleaned search text for the current request. ASP.NET builds a new page object per request,
    ''' so only the copy in Session("serr") outlives it.
    ''' </summary>
    Dim searchtext As String
    ''' <summary>
    ''' Only sets command text and a session value; the grids bound to the three data sources run
    ''' the queries later, so this must run before they select. Each branch sets all three commands,
    ''' so no data source keeps an earlier search's filter.
    ''' </summary>
    Protected Sub SearchBase(sender As Object, e As EventArgs)
        searchtext = Trim(TextBox1.Text)
        ' Each Replace runs once, left to right, so removals can join text: "a--b" becomes "ab",
        ' and "---" leaves "-". A quote is dropped, not doubled, so "O'Neil" is searched as
        ' "ONeil".
        searchtext = Replace(searchtext, "'", "")
        searchtext = Replace(searchtext, "»", "")
        searchtext = Replace(searchtext, "«", "")
        searchtext = Replace(searchtext, "--", "")
        ' With % and * removed, the text cannot add its own wildcards beyond the ones the queries
        ' put around it. An empty result, such as input of only spaces or quotes, makes each
        ' pattern '%%', which matches any non-null value.
        searchtext = Replace(searchtext, "%", "")
        searchtext = Replace(searchtext, "*", "")
        ' Replace compares case-sensitively here and needs the space shown, so "x from y" becomes
        ' "x y", while "From " or "from" with no leading space is kept.
        searchtext = Replace(searchtext, " from", "")
        searchtext = Replace(searchtext, " FROM", "")
        searchtext = Replace(searchtext, "select ", "")
        searchtext = Replace(searchtext, "SELECT ", "")
        searchtext = Replace(searchtext, "update ", "")
        searchtext = Replace(searchtext, "UPDATE ", "")
        searchtext = Replace(searchtext, "drop ", "")
        searchtext = Replace(searchtext, "DROP ", "")
        ' Stored after every removal, so later requests see exactly the text the queries searched
        ' for.
        Session("serr") = searchtext
        ' Three filter levels. With viv False, only organisation and text apply. With viv True and
        ' IspolYes False, one of the pop columns must match. With IspolYes True, more columns can
        ' also match the user.
        If viv = False Then
            ' CONVERT style 104 formats datt0 and dkk0 as dd.mm.yyyy into datt and dkk. nmm takes
            ' the first 18 characters of nmestonah as bigint when it is numeric and holds only
            ' digits, signs and spaces: "123" gives 123. Other values become '', which converts to
            ' 0, so "12a" gives 0. Rows come newest nom first.
            SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dkk0] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') ORDER BY nom DESC"
            ' Same shape for table is, with dsk0 formatted as dsk. It searches its own column set,
            ' including the doppol columns, and orders by nomis descending.
            SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [blank] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') ORDER BY nomis DESC"
            ' Same shape for table vnu, searching poluch and dapo0 among its columns, ordered by
            ' nomis descending.
            SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') ORDER BY nomis DESC"
        Else
            ' Within the user-limited mode, IspolYes chooses between matching only the pop columns
            ' and the wider match below.
            If IspolYes = False Then
                ' Adds the same pop1 to pop5 check to the text filter: a row passes when any of
                ' the five holds @uusa or @adda. The parentheses keep this as an AND with the text
                ' match, not part of the OR list.
                SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dkk0] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC"
                ' Same pop1 to pop5 condition on table is, added to its own text filter.
                SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [blank] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
                ' Same pop1 to pop5 condition on table vnu.
                SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC"
            Else
                ' Also matches a row when @uusa is one item of the comma list in otvall to
                ' otvall3. Each list is wrapped as ", list," and searched for ", user,". Example:
                ' otvall "ab, cd" and @uusa "cd" gives ", ab, cd," containing ", cd,", a match.
                ' @uusa "c" does not match, and neither does "ab,cd" without a space after the
                ' comma. A NULL list yields NULL and matches nothing. Pol or Dop6 equal to @uusa
                ' also qualifies.
                SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otpr] LIKE '%'+@serch+'%' or [datish0] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [dresol0] LIKE '%'+@serch+'%' or [nashin] LIKE '%'+@serch+'%' or [nashdat0] LIKE '%'+@serch+'%' or [dsnk0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dkk0] LIKE '%'+@serch+'%' or [otmet] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC"
                ' For table is, the wider match adds only Otprav or Ispol equal to @uusa. It does
                ' not check the otvall lists.
                SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [blank] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dvxo0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [namdok] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [nvxpol] LIKE '%'+@serch+'%' or [dpol0] LIKE '%'+@serch+'%' or [doppol1] LIKE '%'+@serch+'%' or [doppol2] LIKE '%'+@serch+'%' or [doppol3] LIKE '%'+@serch+'%' or [doppol4] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
                ' For table vnu, the wider match uses the otvall list check as for vx, plus
                ' poluch, Otprav or Ispol equal to @uusa.
                SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([nmestonah] LIKE '%'+@serch+'%' or [datt0] LIKE '%'+@serch+'%' or [nosit] LIKE '%'+@serch+'%' or [tip] LIKE '%'+@serch+'%' or [otprav] LIKE '%'+@serch+'%' or [vxnom] LIKE '%'+@serch+'%' or [pol] LIKE '%'+@serch+'%' or [tema] LIKE '%'+@serch+'%' or [ispol] LIKE '%'+@serch+'%' or [dsk0] LIKE '%'+@serch+'%' or [datisp0] LIKE '%'+@serch+'%' or [dapo0] LIKE '%'+@serch+'%' or [mestonah] LIKE '%'+@serch+'%' or [dop1] LIKE '%'+@serch+'%' or [dop2] LIKE '%'+@serch+'%' or [dop3] LIKE '%'+@serch+'%' or [dop4] LIKE '%'+@serch+'%' or [dop5] LIKE '%'+@serch+'%' or [dop6] LIKE '%'+@serch+'%' or [poluch] LIKE '%'+@serch+'%') and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+[otvall]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall1]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall2]+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+[otvall3]+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC"
            End If
        End If
    End Sub
End Class
