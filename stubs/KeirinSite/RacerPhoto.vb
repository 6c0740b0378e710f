' Stand-in for the official keirin site (keirin.jp): racer photos (/pc/dfw/portal/picture/.../{code}_00.jpg), drawn for each racer.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>選手ごとに色の決まった、小さな顔写真の JPEG。</summary>
Public Module RacerPhoto

    Private ReadOnly Photos As New ConcurrentDictionary(Of String, Byte())

    Public Function Jpeg(code As String) As Byte()
        Return Photos.GetOrAdd(code, AddressOf Draw)
    End Function

    ''' <summary>
    ''' Every code gets a drawn figure whose colours come from its hash, where the real site serves
    ''' a photograph of the racer.
    ''' </summary>
    Private Function Draw(code As String) As Byte()
        Dim h = RaceDay.Hash(code)
        Using bmp As New Bitmap(90, 120), g = Graphics.FromImage(bmp),
              jersey As New SolidBrush(Color.FromArgb(CInt(h And &HFFUI), CInt((h >> 8) And &HFFUI), CInt((h >> 16) And &HFFUI))),
              skin As New SolidBrush(Color.FromArgb(235, 200, 170)),
              helmet As New SolidBrush(Color.FromArgb(40, 40, 60)),
              stream As New MemoryStream()
            g.Clear(Color.FromArgb(205 + CInt(h >> 24) Mod 40, 215, 230))
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.FillEllipse(jersey, 8, 78, 74, 80)
            g.FillEllipse(skin, 26, 30, 38, 46)
            g.FillPie(helmet, 22, 20, 46, 36, 180, 180)
            bmp.Save(stream, ImageFormat.Jpeg)
            Return stream.ToArray()
        End Using
    End Function

End Module
