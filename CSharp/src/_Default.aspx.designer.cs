//------------------------------------------------------------------------------
// The controls of Default.aspx, declared for the code-behind.
//------------------------------------------------------------------------------

using System.Web.UI.WebControls;

public partial class _Default
{
    protected DropDownList DropDownList1;
    protected DropDownList DropDownList2;
    protected DropDownList DropDownList3;
    protected GridView GridView1;
    protected GridView GridView2;
    protected GridView GridView3;
    protected SqlDataSource SqlDataSource1;
    protected SqlDataSource SqlDataSource2;
    protected SqlDataSource SqlDataSource3;
    protected Panel Panel3;
    protected Panel Panel4;
    protected Panel Panel5;
    protected Panel Panel6;
}
