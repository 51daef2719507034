<%@ Page AutoEventWireup="true" Inherits="Contact" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Контакты</title>
</head>
<body>
    <h1>Контакты</h1>
    <p>Регистрация документов организации: по вопросам доступа обращайтесь в канцелярию.</p>
    <p><a href="Default.aspx">К списку документов</a></p>
</body>
</html>
