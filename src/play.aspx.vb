' Renders one album page, picked by the "playlist" query value as an index into the "music"
' entries of /config/music.xml. Page_Load runs three steps in order: loadBaseInfo fills the public
' fields the markup shows, getListResult collects audio files below the album folder, and
' navigateItem builds the previous and next album blocks. The steps share xmlDoc, playID, path and
' lastIndex. composeJSONPlaylist later writes the sorted file list as script object literals. Any
' failure during loading sets playID to -1, and composeJSONPlaylist then writes nothing.
Imports System.Xml
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Configuration


Partial Class streaming_a_play
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The album folder relative to scanDir. loadBaseInfo may append "\mp3", and both the scan and
    ''' composeJSONPlaylist use that final value.
    ''' </summary>
    Public path As String = ""
    Public composer As String = ""
    Public release As String = ""
    Public cdName As String = ""
    Public desc As String = ""
    Public coverImg As String
    ''' <summary>
    ''' Inline style attribute text, switched to display:block when the album has an mp3 subfolder.
    ''' </summary>
    Public convertFlag As String = "style=""display:none"""
    Public downloadPath As String = ""
    Private lastIndex As Integer

    Private imgName As String = ""
    ''' <summary>
    ''' Starts with one slot. The first match fills slot 0 and each later match grows the array by
    ''' one, so three matches give UBound 2 and scanCount 3.
    ''' </summary>
    Private musicFileList(0) As String

    ''' <summary>
    ''' -1 means no album is loaded, which makes composeJSONPlaylist write nothing.
    ''' </summary>
    Private playID As Integer = -1
    Private scanDir As String = ""

    Private xmlDoc As New XmlDocument
    ''' <summary>
    ''' HTML template whose __Link, __AlbumName, __Desc and __ImgPath placeholders are filled by
    ''' navigateItem. It is emptied when there is no previous entry.
    ''' </summary>
    Public previousAlbum As String = "<div class=""item pos-rlt"">" & vbCrLf & _
                                    "<a href=""__Link"" class=""item-overlay active opacity wrapper-md font-xs"">" & vbCrLf & _
                                    "<span class=""block h3 font-bold text-info"">__AlbumName</span>" & vbCrLf & _
                                    "<span class=""text-muted"">__Desc</span>" & vbCrLf & _
                                    "<span class=""bottom wrapper-md block""> 上一专辑 <i class=""icon-arrow-left i-lg pull-left""></i></span></a>" & vbCrLf & _
                                    "<a href=""__Link"">" & vbCrLf & _
                                    "<img class=""img-full"" src=""__ImgPath"" alt=""..."" /></a></div>" & vbCrLf
    Public nextAlbum As String = "<div class=""item pos-rlt"">" & vbCrLf & _
                                    "<a href=""__Link"" class=""item-overlay active opacity wrapper-md font-xs text-right"">" & vbCrLf & _
                                    "<span class=""block h3 font-bold text-warning text-u-c"">__AlbumName</span>" & vbCrLf & _
                                    "<span class=""text-muted"">__Desc</span>" & vbCrLf & _
                                    "<span class=""bottom wrapper-md block""><i class=""icon-arrow-right i-lg pull-right""></i> 下一专辑 </span></a>" & vbCrLf & _
                                    "<a href=""__Link"">" & vbCrLf & _
                                    "<img class=""img-full"" src=""__ImgPath"" alt=""..."" /></a></div>" & vbCrLf

    Private relativePath As String
    ''' <summary>
    ''' Number of audio files found. Zero suppresses the playlist output.
    ''' </summary>
    Public scanCount As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'scan music
        scanDir = ConfigurationManager.AppSettings.Item("musicpath")

        Try

            ' Int drops the fraction, so "2.7" gives 2. A missing parameter makes ToString throw,
            ' and the Catch below handles it.
            playID = CInt(Int(Request.QueryString("playlist").ToString))

            ' Order matters: loadBaseInfo sets path, possibly with "\mp3" appended, before the
            ' scan, and sets lastIndex before navigateItem uses it.
            loadBaseInfo()
            getListResult(path)
            navigateItem()

        Catch ex As Exception
            ' Fields that loadBaseInfo set before the failure keep their values. Only the playlist
            ' output is turned off.
            playID = -1
        End Try


    End Sub
    ''' <summary>
    ''' Writes comma-separated literals without surrounding brackets. With path "a\b" and file
    ''' "cd1\01.mp3" it writes { title:"01",mp3:"../../access_res_music/a/b/cd1/01.mp3",}.
    ''' </summary>
    Protected Sub composeJSONPlaylist()
        Dim playJS As String = ""
        If playID = -1 OrElse scanCount = 0 Then Exit Sub

        For i = 0 To UBound(musicFileList)
            playJS &= "{ title:""" & _
                     System.IO.Path.GetFileNameWithoutExtension(musicFileList(i)) & """,mp3:""../../access_res_music/" & path.Replace("\", "/") & "/" & musicFileList(i).Replace("\", "/") & """,}"
            If i <> UBound(musicFileList) Then playJS &= ","
        Next
        Response.Write(playJS)
    End Sub
    ''' <summary>
    ''' Searches all subfolders and always returns an empty string. Its real results are
    ''' musicFileList and scanCount.
    ''' </summary>
    Private Function getListResult(ByVal scanPath As String) As String
        ' The length of this resolved root is cut from the front of each found path.
        Dim scanRoot As String = My.Computer.FileSystem.GetDirectoryInfo(scanDir & scanPath & "\").FullName
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(scanDir & scanPath & "\", _
                                                                        Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.*")
            ' The path below the scanned folder is kept, so files in subfolders keep their folder.
            relativePath = foundFile.Substring(Len(scanRoot))
            ' Keeps files whose names end in one of these audio extensions, ignoring case.
            If System.Text.RegularExpressions.Regex.IsMatch(relativePath, ".mp3$|.m4a$|.ogg$|.wav$|.flac$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                If scanCount > 0 Then
                    ReDim Preserve musicFileList(UBound(musicFileList) + 1)
                End If
                musicFileList(UBound(musicFileList)) = relativePath
                scanCount = scanCount + 1
            End If
        Next
        ' Sorting by relative path keeps files from the same subfolder together.
        Array.Sort(musicFileList)
        Return ""
    End Function

    Private Sub loadBaseInfo()
        xmlDoc.Load(Page.MapPath("/config/music.xml"))
        ' Five entries give lastIndex 4, the bound navigateItem checks for a next album.
        lastIndex = xmlDoc.SelectSingleNode("MusicList").SelectNodes("music").Count - 1

        ' playID picks an entry in document order. An index past the list raises an exception
        ' here, which Page_Load catches.
        cdName = xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID).SelectSingleNode("title").InnerText
        release = xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID).SelectSingleNode("release").InnerText
        composer = xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID).SelectSingleNode("composer").InnerText
        desc = xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID).SelectSingleNode("desc").InnerText
        path = xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID).SelectSingleNode("path").InnerText
        ' Built before the mp3 check, so dl_vpath carries the entry's own path. The trailing
        ' "dls=n" becomes "dls=ny" when an mp3 folder exists.
        downloadPath = "download.aspx?dl_dpath=" & HttpUtility.UrlEncode(scanDir) & "&dl_vpath=" & HttpUtility.UrlEncode(path) & "&dl_dn=" & HttpUtility.UrlEncode(cdName) & "&dl_cps=" & HttpUtility.UrlEncode(composer) & "&dls=n"
        imgName = xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID).SelectSingleNode("cover").InnerText
        ' Uses path before "\mp3" can be appended, so the cover is looked up in the album folder
        ' itself.
        coverImg = path.Replace("\", "/") & "/" & imgName.Replace("\", "/")

        If My.Computer.FileSystem.DirectoryExists(scanDir & path & "\mp3\") Then
            path &= "\mp3"
            convertFlag = "style=""display:block"""
            downloadPath &= "y"
        End If
    End Sub

    ''' <summary>
    ''' Fills each template from the neighbouring entry, or blanks it at either end of the list.
    ''' </summary>
    Private Sub navigateItem()
        'previous
        If playID - 1 < 0 Then
            previousAlbum = ""

        Else
            ' The neighbour's description is shortened, and its cover path is joined under
            ' ../../access_res_music/ with backslashes turned into slashes.
            previousAlbum = previousAlbum.Replace("__Link", "play.aspx?playlist=" & CStr(playID - 1)).Replace("__Desc", _
        shortString(xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID - 1).SelectSingleNode("desc").InnerText)).Replace("__AlbumName", _
        xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID - 1).SelectSingleNode("title").InnerText).Replace("__ImgPath", _
        "../../access_res_music/" & xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID - 1).SelectSingleNode("path").InnerText.Replace("\", "/") & "/" & xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID - 1).SelectSingleNode("cover").InnerText.Replace("\", "/"))
        End If
        'next
        If playID + 1 > lastIndex Then
            ' The last entry, where playID equals lastIndex, has no next album.
            nextAlbum = ""
        Else
            nextAlbum = nextAlbum.Replace("__Link", "play.aspx?playlist=" & CStr(playID + 1)).Replace("__Desc", _
        shortString(xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID + 1).SelectSingleNode("desc").InnerText)).Replace("__AlbumName", _
        xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID + 1).SelectSingleNode("title").InnerText).Replace("__ImgPath", _
        "../../access_res_music/" & xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID + 1).SelectSingleNode("path").InnerText.Replace("\", "/") & "/" & xmlDoc.SelectSingleNode("MusicList").SelectNodes("music")(playID + 1).SelectSingleNode("cover").InnerText.Replace("\", "/"))
        End If
    End Sub

    ''' <summary>
    ''' A 30-character text becomes its first 25 characters plus " ...". Texts of 25 characters or
    ''' fewer come back unchanged.
    ''' </summary>
    Private Function shortString(ByVal ori As String) As String
        If Len(ori) > 25 Then
            Return Mid(ori, 1, 25) & " ..."
        Else
            Return ori
        End If
    End Function


End Class
