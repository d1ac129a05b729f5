<%@ Page Language="C#" AutoEventWireup="false" Inherits="streaming_a_play" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title><%= cdName %></title>
</head>
<body>
<img src="../../access_res_music/<%= coverImg %>" alt="封面" />
<h1><%= cdName %></h1>
<p>作曲：<%= composer %></p>
<p>发行：<%= release %></p>
<p><%= desc %></p>
<p>共 <%= scanCount %> 首</p>
<p <%= convertFlag %>>本专辑播放的是转换后的 mp3 副本。</p>
<p><a href="<%= downloadPath %>">下载专辑</a></p>
<%= previousAlbum %>
<%= nextAlbum %>
<audio id="player" controls></audio>
<ol id="tracks"></ol>
<script>
var playlist = [<% composeJSONPlaylist(); %>];
var player = document.getElementById("player"), current = 0;
function play(i) { current = i; player.src = playlist[i].mp3; player.play(); }
playlist.forEach(function (track, i) {
  var item = document.createElement("li");
  item.textContent = track.title;
  item.onclick = function () { play(i); };
  document.getElementById("tracks").appendChild(item);
});
player.onended = function () { if (current + 1 < playlist.length) play(current + 1); };
</script>
</body>
</html>
