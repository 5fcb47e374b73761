<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.uscYouTubePlaylist" %>
<div class="youtube_playlist" title="<%= GetText("[ME_TXT-More]") %>"></div>
