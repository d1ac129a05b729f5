' The partial part that ASP.NET generates beside the page's code: it makes the class Public, so
' that the page class compiled from streaming/a/play.aspx can inherit it.
Partial Public Class streaming_a_play
End Class
