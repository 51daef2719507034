Imports System.Web.UI

Partial Public Class Contact
    Inherits Page

End Class
