' Maps a venue code to a bank circumference in meters from a fixed table, defaulting to 400 for
' unlisted codes.
Option Strict On
Option Explicit On

Namespace Forecast
''' <summary>
'''  場コード → 1バンクの周長（m）。未収録の場は 400。
''' </summary>
Public Module BankCatalog

    Private ReadOnly Lengths As Dictionary(Of Integer, Integer) =
        New Dictionary(Of Integer, Integer) From {
            {31, 333}, {36, 333}, {37, 333}, {46, 333}, {53, 333}, {63, 333},
            {22, 335},
            {24, 500}, {25, 500}, {74, 500},
            {32, 250}
        }

    Public Function Length(placeCode As Integer) As Integer
        Dim v As Integer
        ' Example: code 22 gives 335; an unlisted code such as 99 gives 400.
        If Lengths.TryGetValue(placeCode, v) Then Return v
        Return 400
    End Function

End Module
End Namespace
