Imports System.Drawing.Text

''' <summary>
''' The fonts of the labels and the track list, loaded from the files in data/fonts.
''' </summary>
Public Module CustomFonts
    Private ReadOnly gameGirlFile As PrivateFontCollection = FontFile("data/fonts/gamegirl.ttf")
    Private ReadOnly lcdFile As PrivateFontCollection = FontFile("data/fonts/lcd.ttf")
    Public ReadOnly GameGirl6pt As Font = FontOf(gameGirlFile, 6)
    Public ReadOnly LCD40 As Font = FontOf(lcdFile, 40)

    Private Function FontFile(path As String) As PrivateFontCollection
        Dim collection As New PrivateFontCollection
        collection.AddFontFile(path)
        Return collection
    End Function

    Private Function FontOf(collection As PrivateFontCollection, emSize As Single) As Font
        ' Under Mono, libgdiplus 6.1 can't measure a font of a private collection, so there the
        ' family is taken by its name from the installed fonts.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return New Font(collection.Families(0).Name, emSize)
        Return New Font(collection.Families(0), emSize)
    End Function
End Module
