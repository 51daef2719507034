/*
 * Rebuilds the three document grids on this page whenever the status filter in DropDownList3
 * changes. The handler first reads the current user's login9 row, keyed by Session["usverr"], to
 * get a parent value and two visibility flags. It then resolves that parent to a top-level row and
 * looks up DropDownList2's selection in rekv, writing the results into session. Next it picks a
 * SELECT text for each of SqlDataSource1, 2 and 3, over tables vx, is and vnu, based on the
 * selected filter and the two flags. Finally it rebinds GridView1 to GridView3 so they rerun those
 * commands, and records the filter in Session["filter"].
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Data.SqlClient;

public partial class _Default : System.Web.UI.Page
{
    /// <summary>
    /// The order of steps matters here. The flags must be loaded before the branch below is chosen,
    /// because that branch depends on vivas and vivasisp. Each SelectCommand must also be replaced
    /// before the grids rebind. If any query throws, finally disposes the connection, but the
    /// exception escapes before the rebind and before the filter is saved.
    /// </summary>
    protected void DropDownList3_SelectedIndexChanged(object sender, EventArgs e)
    {
        decimal baas;
        // This placeholder literal stays in parent when no login9 row matches. In that case the
        // second query searches for a [key] equal to this literal.
        string parent = "не задан";
        // Both flags default to true. A user with no login9 row therefore gets the per-user branch
        // with the most alternatives: the pop columns, the otvall lists and the sender and
        // recipient columns.
        bool vivas = true;
        bool vivasisp = true;

        // Session["baas"] is reset to 1 before the rekv lookup. It stays 1 unless that lookup
        // returns a row.
        baas = 1;
        Session["baas"] = baas;
        // Session["serr"] is cleared on every filter change; nothing later in this method sets it
        // again.
        Session["serr"] = "";

        // The connection is created before the try block so that finally can dispose it. The three
        // lookups share it in turn, each on its own reader.
        SqlConnection conn = new SqlConnection(this.GetConnectionStringByName("DefaultConnection"));

        try
        {
            // Convert.ToString turns a missing Session["usverr"] entry into an empty string. The
            // query then matches only login9 rows whose text is empty.
            SqlCommand cmd = new SqlCommand("SELECT parent, viv, ispolyes FROM login9 where text = @usver;", conn);
            cmd.Parameters.AddWithValue("@usver", Convert.ToString(Session["usverr"]));
            conn.Open();
            SqlDataReader reader = cmd.ExecuteReader();
            // With several matching rows, each pass overwrites the values, so the last row read
            // decides parent, both flags and their session copies. With no rows, the defaults
            // above remain, and the session keys aab, vivas and vivasisp keep whatever values they
            // held before.
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    // Console output is diagnostic only and has no effect on the page or the
                    // session.
                    Console.WriteLine(reader.GetString(0) + "\t" + reader.GetBoolean(1) + "\t" + reader.GetBoolean(2));
                    Session["aab"] = reader.GetString(0);
                    parent = reader.GetString(0);
                    vivas = reader.GetBoolean(1);
                    vivasisp = reader.GetBoolean(2);

                    // The session copies are written on every pass, so after the loop they always
                    // agree with the local flags.
                    Session["vivas"] = reader.GetBoolean(1);
                    Session["vivasisp"] = reader.GetBoolean(2);
                }
            }
            else
            {
                // No rows leaves parent at its placeholder and both flags true.
                Console.WriteLine("No rows found.");
            }
            // Each reader is closed before the next ExecuteReader on the same connection. A
            // SqlConnection allows only one open reader at a time unless MARS is enabled.
            reader.Close();

            // Resolves the user's parent to the text of a top-level row (parent = '0_') whose
            // [key] equals that parent. If there is no such row, "aad" is left unchanged.
            cmd = new SqlCommand("SELECT text, parent FROM login9 where [key] = @key and parent = '0_' ;", conn);
            cmd.Parameters.AddWithValue("@key", parent ?? "");
            reader = cmd.ExecuteReader();
            if (reader.HasRows)
            {
                // If several top-level rows share that key, the text of the last one read ends up
                // in Session["aad"].
                while (reader.Read())
                {
                    Console.WriteLine(reader.GetString(0) + "\t" + reader.GetString(1));
                    Session["aad"] = reader.GetString(0);
                }
            }
            else
            {
                Console.WriteLine("No rows found.");
            }
            reader.Close();
            // Looks up the nn value for the rekv row named by DropDownList2's selected value.
            // GetDecimal below requires nn to be a SQL decimal or numeric column; any other type
            // throws an InvalidCastException.
            cmd = new SqlCommand("SELECT nn FROM rekv where naim=@naim;", conn);
            cmd.Parameters.AddWithValue("@naim", DropDownList2.SelectedValue ?? "");
            reader = cmd.ExecuteReader();
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    Console.WriteLine(reader.GetDecimal(0));
                    // This overwrites the default 1. With several matching rows, the last one read
                    // wins.
                    Session["baas"] = reader.GetDecimal(0);
                }
            }
            else
            {
                Console.WriteLine("No rows found.");
            }
            reader.Close();
            // The connection is closed here because the rest of the try block only assigns SQL
            // text. Each SqlDataSource opens its own connection when its grid binds.
            conn.Close();



            // The four filter blocks are separate if statements that compare the exact text of the
            // selected value. A value matching none of them leaves all three SelectCommand
            // properties unchanged, and the grids below rebind with those. Under "Все" no status
            // condition is added. None of @bassa, @uusa or @adda is added in this method, so each
            // data source must declare them in its SelectParameters for these commands to run.
            if (DropDownList3.SelectedValue == "Все")
            {
                // With vivas false, every row whose org equals @bassa is shown, with no per-user
                // condition. In every branch, datt and dkk or dsk are the datt0, dkk0 or dsk0
                // values converted with style 104, which renders a date as dd.mm.yyyy.
                if (vivas == false)
                {
                    // nmm keeps nmestonah only when ISNUMERIC accepts it and it contains nothing
                    // but digits, spaces, plus and minus. Its first 18 characters are then
                    // converted to bigint, which stays under bigint's 19-digit limit. For example,
                    // '00123' gives 123. '12.5' passes ISNUMERIC but fails the character test, and
                    // the resulting empty string converts to 0.
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa ORDER BY nom DESC";
                    // The [is] and [vnu] commands format dsk0 instead of dkk0 and sort by nomis
                    // rather than nom. All three sort descending, so the highest number comes
                    // first.
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa ORDER BY nomis DESC";
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa ORDER BY nomis DESC";
                }
                else
                {
                    // With vivasisp false, rows are limited to those where any of pop1 to pop5
                    // equals either @uusa or @adda.
                    if (vivasisp == false)
                    {
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC";
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                    }
                    else
                    {
                        // Each otvall column is matched as a list whose entries are separated by a
                        // comma and a space. Wrapping the trimmed value in ', ' and ',' makes the
                        // LIKE match whole entries only. For example, 'AB, C' becomes ', AB, C,':
                        // @uusa 'C' builds '%, C,%' and matches, while 'B' builds '%, B,%' and
                        // does not. An entry joined by a bare comma, as in 'AB,C', never matches
                        // 'C'. For vx, Pol and Dop6 are also compared with @uusa.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC";
                        // For [is], the extra alternatives are only Otprav and Ispol; no otvall
                        // test is applied to this table.
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                        // [vnu] combines both: the four otvall list tests plus poluch, Otprav and
                        // Ispol.
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                    }
                }
            }
            // This filter keeps only rows whose completion column is an empty string: dsnk0 for vx
            // and datisp0 for is and vnu. A NULL in that column fails the = '' test and is
            // excluded. The per-user branches repeat those of the first filter, with this
            // condition added.
            if (DropDownList3.SelectedValue == "Не исполненные")
            {
                if (vivas == false)
                {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa ORDER BY nom DESC";
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC";
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa ORDER BY nomis DESC";
                }
                else
                {
                    if (vivasisp == false)
                    {
                        // This is the same pop-only restriction as the "Все" block, now combined
                        // with the empty-completion test.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC";
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                    }
                    else
                    {
                        // This is the widest per-user branch again, with the same otvall list
                        // matching as above plus the empty-completion test.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC";
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]='' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                    }
                }
            }
            // This filter keeps rows flagged ktr=1 in vx and kon=1 in is and vnu. The three flag
            // branches are otherwise identical to those of the other filters.
            if (DropDownList3.SelectedValue == "На контроле")
            {
                if (vivas == false)
                {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa ORDER BY nom DESC";
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC";
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa ORDER BY nomis DESC";
                }
                else
                {
                    if (vivasisp == false)
                    {
                        // Only flagged rows where one of the pop columns holds @uusa or @adda are
                        // kept.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC";
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                    }
                    else
                    {
                        // This applies the same otvall, Pol, Dop6, Otprav, Ispol and poluch
                        // alternatives per table, restricted to flagged rows.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [ktr]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC";
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [kon]=1 and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                    }
                }
            }
            // This filter is the complement of the empty-completion one: rows with a non-empty
            // dsnk0 or datisp0. A row whose column is NULL appears in neither filter, because both
            // = '' and <> '' evaluate to unknown for NULL. It does appear under "Все".
            if (DropDownList3.SelectedValue == "Исполненные")
            {
                if (vivas==false)
                {
                    SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa ORDER BY nom DESC";
                    SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC";
                    SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa ORDER BY nomis DESC";
                }
                else
                {
                    if (vivasisp == false)
                    {
                        // Completed rows are further limited to pop1 to pop5 matching @uusa or
                        // @adda.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nom DESC";
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda) ORDER BY nomis DESC";
                    }
                    else
                    {
                        // The widest per-user branch for completed rows has the same per-table
                        // extra columns as in the other filters.
                        SqlDataSource1.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dkk0, 104) AS dkk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vx] WHERE [dsnk0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [Pol]= @uusa or [Dop6]= @uusa) ORDER BY nom DESC";
                        SqlDataSource2.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [is] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                        SqlDataSource3.SelectCommand = "SELECT *, CONVERT(VarChar(50), datt0, 104) AS datt, CONVERT(VarChar(50), dsk0, 104) AS dsk, CONVERT(bigint, (case when ISNUMERIC(nmestonah)=1 AND nmestonah NOT LIKE '%[^-+ 0-9]%' then SUBSTRING(nmestonah, 1, 18) else '' end) ) AS nmm FROM [vnu] WHERE [datisp0]<>'' and [org]= @bassa and ([pop1]= @uusa or [pop2]= @uusa or [pop3]= @uusa or [pop4]= @uusa or [pop5]= @uusa or [pop1]= @adda or [pop2]= @adda or [pop3]= @adda or [pop4]= @adda or [pop5]= @adda or (', '+trim([otvall])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall1])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall2])+',') LIKE '%'+ (', '+@uusa+',')+'%' or (', '+trim([otvall3])+',') LIKE '%'+ (', '+@uusa+',')+'%' or [poluch]= @uusa or [Otprav]= @uusa or [Ispol]= @uusa) ORDER BY nomis DESC";
                    }
                }
            }
        }
        finally
        {
            // Dispose runs however the try block ends, so the connection is also released when a
            // query throws before conn.Close is reached.
            if (conn != null)
            {
                conn.Dispose();
            }
        }
            // Rebinding makes each GridView rerun its data source's current SelectCommand. These
            // calls sit after finally, so they are skipped when an exception escapes the try
            // block.
            GridView1.DataBind();
        GridView2.DataBind();
        GridView3.DataBind();
        // Session["filter"] is written last, so it changes only after all three grids have rebound
        // without an exception.
        Session["filter"] = DropDownList3.SelectedValue;
    }
}
