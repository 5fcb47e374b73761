<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.uscFileUpload" %>
<input type="file" name="UploadFile" id="UploadFile" />
