/*
 * Handles a change of the document-type drop-down by showing one of three grids, reloading the
 * user's access settings and rewriting the SQL of all three grid data sources. The login9 table is
 * read twice and the rekv table once over one connection, and the results go into both locals and
 * Session. The locals vivas and vivasisp then pick one of three access levels, and DropDownList3
 * picks a status filter. Each of the three data sources gets a query for its own table: vx, is or
 * vnu. All three grids are rebound, and Session counters are reset so later handlers start from a
 * known state.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Data.SqlClient;
using System.Text;
using Microsoft.VisualBasic;
using System.Data;

public partial class _Default : System.Web.UI.Page
{
    /// <summary>
    /// Runs on each postback where DropDownList1's selection changed. The three SqlDataSource
    /// commands are rebuilt from scratch each time, from the current DropDownList2 and
    /// DropDownList3 values and the user row found in login9.
    /// </summary>
    protected void DropDownList1_SelectedIndexChanged(object sender, EventArgs e)
    {
        // Reset here and again at the end of the method, so the value is 0 even if a later step
        // throws.
        Session["nini"] = 0;
        // These are three separate ifs, not an else-if chain. A value that matches none of the
        // three strings leaves all grid visibility as it was, while the queries below are still
        // rebuilt and rebound.
        if (DropDownList1.SelectedValue == "Входящие")
        {
            GridView1.Visible = true;
            GridView2.Visible = false; GridView3.Visible = false;
        }
        if (DropDownList1.SelectedValue == "Исходящие")
        {
            GridView1.Visible = false;
            GridView2.Visible = true; GridView3.Visible = false;
        }
        if (DropDownList1.SelectedValue == "Внутренние")
        {
            GridView1.Visible = false; GridView2.Visible = false;
            GridView3.Visible = true;
        }
        // Session values are cleared on every type switch, so state kept for the previously shown
        // grid does not carry over.
        Session["sese"] = ""; Session["dese"] = 1; Session["serr"] = "";
        // Panel3 is shown and Panels 4 to 6 are hidden, whichever grid is selected.
        Panel3.Visible = true; Panel4.Visible = false;
        Panel5.Visible = false;
          Panel6.Visible = false;
        // Placeholder kept when login9 has no row for the user. The second query then looks for a
        // [key] equal to this text, which normally matches nothing and leaves Session["aad"]
        // unchanged.
        string parent = "не задан";
          // Both flags default to true. A user with no login9 row therefore falls into the widest
          // filter branch below (the otvall lists plus the named-person columns), not the
          // unfiltered one.
          Boolean vivas = true;
        Boolean vivasisp = true;
        // Default for Session["baas"], kept when rekv has no row whose naim equals DropDownList2's
        // value.
        Decimal baas = 1;
        Session["baas"] = baas;
              // All three lookups share this connection in sequence. Each reader is closed before
              // the next ExecuteReader, because one connection allows only one open reader unless
              // multiple active result sets are enabled. If the connection string is null, Open
              // fails before any query runs.
              using (SqlConnection conn = new SqlConnection(GetConnectionStringByName("DefaultConnection")))
            {
                // Finds the current user's row by its text column. It yields the parent key and
                // the two booleans that choose the access level for the grid queries.
                SqlCommand cmd = new SqlCommand("SELECT parent, viv, ispolyes FROM login9 where text = @usverr;", conn);
                // Convert.ToString on a missing Session["usverr"] gives an empty string rather
                // than null, so the query then searches for text = '' instead of failing.
                cmd.Parameters.AddWithValue("@usverr", Convert.ToString(Session["usverr"]));

                conn.Open();
                // With several matching rows, the loop below overwrites the values, and the last
                // row read wins for parent, vivas and vivasisp.
                SqlDataReader reader = cmd.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        Console.WriteLine(reader.GetString(0) + "\t" + reader.GetBoolean(1) +"\t" + reader.GetBoolean(2));
                        // GetString and GetBoolean throw on a database NULL, so parent, viv and
                        // ispolyes must be non-null in any row that can match the user.
                        Session["aab"] = reader.GetString(0);
                        // The locals drive the query choice in this request. The Session copies
                        // keep them for other handlers. When no row is found, the Session copies
                        // are not overwritten and keep any earlier value, while the locals stay
                        // true.
                        parent = reader.GetString(0);vivas = reader.GetBoolean(1);vivasisp = reader.GetBoolean(2);
                          Session["vivas"] = reader.GetBoolean(1);
                        Session["vivasisp"] = reader.GetBoolean(2);
                    }
                }
                else
                {
                    Console.WriteLine("No rows found.");
                }
                // Closing here frees the connection for the next command. Reusing the variable
                // without closing would make the next ExecuteReader fail.
                reader.Close();
                // Looks up the login9 row whose [key] is the user's parent, limited to rows whose
                // own parent is the literal '0_'. Its text becomes Session["aad"].
                cmd = new SqlCommand("SELECT text, parent FROM login9 where [key] = @parent and parent = '0_' ;", conn);
                cmd.Parameters.AddWithValue("@parent", parent);
                reader = cmd.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        Console.WriteLine(reader.GetString(0) + "\t" + reader.GetString(1));
                        // Set only when a matching row exists. With duplicates, the last one read
                        // is kept.
                        Session["aad"] = reader.GetString(0);
                    }
                }
                else
                {
                    Console.WriteLine("No rows found.");
                }
                reader.Close();
                // Resolves the name selected in DropDownList2 to its numeric nn. When found, this
                // replaces the default 1 in Session["baas"].
                cmd = new SqlCommand("SELECT nn FROM rekv where naim=@naim;", conn);
                // SelectedValue returns an empty string when nothing is selected, so with no
                // selection the query looks for naim = ''.
                cmd.Parameters.AddWithValue("@naim", DropDownList2.SelectedValue ?? "");
                reader = cmd.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        Console.WriteLine(reader.GetDecimal(0));
                        // GetDecimal requires nn to be a non-null decimal-compatible column. A
                        // NULL nn throws and aborts the handler before any grid is rebound.
                        Session["baas"] = reader.GetDecimal(0);
                    }
                }
                else
                {
                    Console.WriteLine("No rows found.");
                }
                reader.Close();
                conn.Close();
            }
       
        // Four status filters follow, each with the same three access levels. A DropDownList3
        // value outside these four leaves every SelectCommand as it was before this call. In every
        // query, values for @bassa, @uusa and @adda are not supplied in this method, so each data
        // source's own parameter collection must define them.
        if (DropDownList3.SelectedValue == "Все")
        {
                // When viv is false, each data source gets every row for the organisation (@bassa)
                // with no per-user filter. Only a true viv narrows the result to rows tied to the
                // user.
                if (!vivas)
                {

                // Style 104 formats datt0 and dkk0 as dd.mm.yyyy text. The nmm column keeps
                // nmestonah only when ISNUMERIC accepts it and it contains nothing but digits,
                // signs and spaces. For example, '12345' gives 12345, while '1,5' passes ISNUMERIC
                // but fails the LIKE, so '' is converted and gives 0. SUBSTRING caps the text at
                // 18 characters so the bigint conversion does not overflow.
                SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC";

                SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC";

                SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC";
                }
                else
                {
                    // With viv true and ispolyes false, a row is shown only when @uusa or @adda
                    // equals one of the pop1 to pop5 columns.
                    if (!vivasisp)
                {
                    // The vx table uses dkk0 as its second date and sorts on nom. The is and vnu
                    // queries use dsk0 and nomis instead, so the column lists are not
                    // interchangeable between the three data sources.
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC";

                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";

                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                }
                else
                {
                    // With both flags true, the pop match is widened. A row also matches when
                    // @uusa is a whole entry in any otvall list, or equals Pol or Dop6. Both sides
                    // are wrapped in ', ' and ',', so a list 'AB, B' becomes ', AB, B,', and the
                    // pattern '%, B,%' matches only the whole entry B. A list written without the
                    // space after the comma, such as 'A,B', does not match B.
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC";
                   // For the is table, the widest level adds only direct matches on Otprav or
                   // Ispol. It has no otvall list search.
                   SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                   // For the vnu table, the widest level combines the otvall list search with
                   // direct matches on poluch, Otprav and Ispol.
                   SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                }
                }
        }
        // This filter keeps rows whose completion column is an empty string. That column is dsnk0
        // for vx and datisp0 for is and vnu. A NULL there matches neither this filter nor the one
        // for executed rows, because comparisons with NULL are never true.
        if (DropDownList3.SelectedValue == "Не исполненные")
        {
                if (!vivas)
                {

                // Same columns and access logic as the matching "Все" query, with the dsnk0 = ''
                // condition added before the organisation check.
                SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC";

                // The is and vnu tables test datisp0, not dsnk0. A new status filter must use the
                // right column for each table.
                SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC";

                SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC";
                }
                else
                {
                    if (!vivasisp)
                {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC";

                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";

                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                }
                else
                {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC";
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                }
                }
        }
        // This filter keeps flagged rows. The flag is ktr = 1 in vx and kon = 1 in is and vnu.
        if (DropDownList3.SelectedValue == "На контроле")
        {
                if (!vivas)
                {

                // The access branches below repeat the same pop, otvall and named-person
                // conditions as the other filters. Only the leading status condition differs.
                SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC";

                // The flag column here is kon, unlike the ktr used for vx above.
                SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC";

                SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC";
                }
                else
                {
                    if (!vivasisp)
                    {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC";

                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";

                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                    }
                    else
                    {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC";
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                    }
                }
        }
        // The opposite of "Не исполненные": it keeps rows whose completion column is a non-empty
        // string. NULL values are again left out.
        if (DropDownList3.SelectedValue == "Исполненные")
        {
                if (!vivas)
                {

                // dsnk0 <> '' mirrors the = '' test above, so together the two filters cover every
                // non-NULL value exactly once.
                SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa ORDER BY nom DESC";

                SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC";

                SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC";
                }
                else
                {
                    if (!vivasisp)
                {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC";

                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";

                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                }
                else
                {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC";
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk,  CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                }
                }
        }



        // All three grids are rebound, hidden ones included. Their data sources then hold the new
        // commands whichever grid is shown next.
        GridView1.DataBind();GridView2.DataBind(); GridView3.DataBind();
        // Stores which document type is active, so other handlers can tell which of the three
        // grids the user is looking at.
        Session["jura0"]=DropDownList1.SelectedValue;
        // Session["nini"] is set to 0 a second time, after binding. Session["pepe"] is reset
        // alongside it.
        Session["nini"] = 0;
        Session["pepe"] = 0;
    }

    /// <summary>
    /// The connection string of that name from Web.config's connectionStrings, or null when there
    /// is none.
    /// </summary>
    protected string GetConnectionStringByName(string name)
    {
        // The indexer returns null for a name that is absent from connectionStrings rather than
        // throwing, which is why the null check below is needed.
        System.Configuration.ConnectionStringSettings settings = System.Configuration.ConfigurationManager.ConnectionStrings[name];
        // A null result is passed on unchanged. The SqlConnection built from it then fails when
        // Open is called, not at construction.
        return settings == null ? null : settings.ConnectionString;
    }
}
