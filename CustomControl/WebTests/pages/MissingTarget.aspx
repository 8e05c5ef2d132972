<%@ Page Language="C#" %>
<%@ Register TagPrefix="cc" Namespace="CustomControl" Assembly="CustomControl.Web" %>
<script runat="server">
  protected void Page_PreInit(object sender, EventArgs e)
  {
      Session["Greeting"] = "Hello";
  }
</script>
<html><body><form id="form1" runat="server">
<asp:Label ID="lblGreeting" runat="server" />
<cc:SetValue ID="setGreeting" runat="server" ContainerType="Session" ContainerName="Greeting"
    ExpressionSourcePropertyName="Text" DestControlId="lblNoSuchLabel" DestControlPropertyName="Text" />
</form></body></html>
