<%@ Page Language="C#" Inherits="SaveLoadSample.Web.SaveLoadSampleTestPage" ValidateRequest="false" %>
<!DOCTYPE html>
<html>
<head><title>SaveLoadSample</title></head>
<body>
	<form runat="server">
		<textarea name="serializedDiagram" rows="20" cols="80"><%= LoadString() %></textarea>
		<input type="submit" value="Export to PDF and PNG" />
	</form>
</body>
</html>
