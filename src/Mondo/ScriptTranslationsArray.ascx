<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.ScriptTranslationsArray" %>
<script type="text/javascript">var ScriptTranslations = <%= GetTranslations() %>;</script>
