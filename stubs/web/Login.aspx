<%-- Stand-in for the CRM web application's part in front of the custom action page (001): logs in to an
     address book through Valraria.Data, keeps the login string and the AddressBookMaster in the session
     (Session["loginstring"], Session["maxAb"]) and posts the picked contact's key as CurrentKey to WebForm1.aspx.
     start.sh serves it in the same ASP.NET application as the page. --%>
<%@ Page Language="C#" EnableViewState="false" %>
<%@ Import Namespace="Valraria.Data" %>
<script runat="server">
  string message = "";
  AbEntryList contacts;

  void Page_Load(object sender, EventArgs e)
  {
    if (Request.HttpMethod == "POST" && Request.Form["UserId"] != null)
    {
      AddressBookMaster ab = new AddressBookMaster();
      string loginString = ab.Login(Request.Form["AddressBook"], Request.Form["UserId"], Request.Form["Password"]);
      if (loginString == null)
      {
        Session.Remove("loginstring");
        message = "Login failed: wrong user id or password.";
      }
      else
      {
        Session["loginstring"] = loginString;
        Session["maxAb"] = ab;
      }
    }
    if (Session["loginstring"] != null)
      contacts = ((AddressBookMaster)Session["maxAb"]).CreateAbEntryAccess((string)Session["loginstring"]).ReadContactList();
  }
</script>
<!DOCTYPE html>
<html>
<head><title>CRM stand-in: log in and pick a contact</title></head>
<body>
  <p><%= Server.HtmlEncode(message) %></p>
  <form method="post" action="Login.aspx">
    Address book <input name="AddressBook" value="Video Store" />
    User id <input name="UserId" value="MASTER" />
    Password <input name="Password" type="password" />
    <input type="submit" value="Log in" />
  </form>
<% if (contacts != null) { %>
  <p>Logged in: <%= Server.HtmlEncode((string)Session["loginstring"]) %></p>
  <form method="post" action="WebForm1.aspx">
    <select name="CurrentKey" size="10">
<% foreach (AbEntry c in contacts) { %>
      <option value="<%= Server.HtmlEncode(c.Key) %>"><%= Server.HtmlEncode(c.Key + "  " + (c.MrMs + " " + c.FirstName + " " + c.Initial + " " + c.LastName).Trim() + "  " + c.Company) %></option>
<% } %>
    </select>
    <input type="submit" value="Show rentals" />
  </form>
<% } %>
</body>
</html>
