<%@ Page Language="C#" Inherits="Errorpage" %>
<html><body><asp:Literal ID="MessageText" runat="server" Mode="Encode" /></body></html>
