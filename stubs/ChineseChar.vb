' Stand-in for Microsoft.International.Converters.PinYinConverter.ChineseChar, which no package
' registry serves. It answers from Debian's Unihan data: kTotalStrokes for the strokes and kMandarin
' for the readings, in plain letters with the tone marks removed.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text

Namespace Microsoft.International.Converters.PinYinConverter
    Public Class ChineseChar
        Private Shared ReadOnly Strokes As New Lazy(Of Dictionary(Of Integer, String))(Function() Stubs.Unihan.ReadField("IRGSources", "kTotalStrokes"))
        Private Shared ReadOnly Readings As New Lazy(Of Dictionary(Of Integer, String))(Function() Stubs.Unihan.ReadField("Readings", "kMandarin"))

        Private ReadOnly mCode As Integer

        Public Shared Function IsValidChar(ByVal ch As Char) As Boolean
            Return Readings.Value.ContainsKey(AscW(ch))
        End Function

        Public Sub New(ByVal ch As Char)
            If Not IsValidChar(ch) Then Throw New NotSupportedException("Not a Chinese character: " & ch)
            mCode = AscW(ch)
        End Sub

        Public ReadOnly Property StrokeNumber As Short
            Get
                Return CShort(Strokes.Value(mCode).Split(" "c)(0))
            End Get
        End Property

        ''' <summary>
        ''' The Mandarin readings, most frequent first: 中 gives "zhong".
        ''' </summary>
        Public ReadOnly Property Pinyins As ReadOnlyCollection(Of String)
            Get
                Dim list As New List(Of String)
                For Each sReading As String In Readings.Value(mCode).Split(" "c)
                    list.Add(sWithoutTone(sReading))
                Next
                Return list.AsReadOnly()
            End Get
        End Property

        Private Shared Function sWithoutTone(ByVal psReading As String) As String
            Dim sb As New StringBuilder
            For Each ch As Char In psReading.Normalize(NormalizationForm.FormD)
                If CharUnicodeInfo.GetUnicodeCategory(ch) <> UnicodeCategory.NonSpacingMark Then sb.Append(ch)
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
