<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.AppointmentDetails" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<mondo:LanguageToken ID="uscToken" runat="server" />
<p>From <select name="From" id="From"><%= FillAndSelectFromAddress() %></select></p>
<p>Subject <input type="text" name="Description" id="Description" /></p>
<p>Location <input type="text" name="Location" id="Location" /></p>
<p>Start <input type="text" name="StartTime" id="StartTime" /> Finish <input type="text" name="FinishTime" id="FinishTime" /> <label><input type="checkbox" name="AllDayEvent" value="1" /> All day</label></p>
<p>Attendees <input type="text" name="Attendees" id="Attendees" /></p>
<p><textarea name="Notes" id="Notes" rows="6" cols="60"></textarea></p>
<script type="text/javascript">var FormsPath = '<%= gFormsPath %>';</script>
