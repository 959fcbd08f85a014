' Stand-in for StrConv's TraditionalChinese and SimplifiedChinese conversions, which throw
' PlatformNotSupportedException under Mono. Each character is mapped through the Unihan
' kTraditionalVariant or kSimplifiedVariant field; every other conversion goes to
' Microsoft.VisualBasic's own StrConv. It plugs in by name: clsDMPayment calls StrConv unqualified
' from namespace DLL_DataManagement, clsDMVoucher calls Microsoft.VisualBasic.StrConv from it.
Imports System.Text
Imports VB = Microsoft.VisualBasic

Namespace DLL_DataManagement
    Public Module ChineseStrConv
        Private ReadOnly Traditional As New Lazy(Of Dictionary(Of Integer, String))(Function() Stubs.Unihan.ReadField("Variants", "kTraditionalVariant"))
        Private ReadOnly Simplified As New Lazy(Of Dictionary(Of Integer, String))(Function() Stubs.Unihan.ReadField("Variants", "kSimplifiedVariant"))
        Private ReadOnly Frequency As New Lazy(Of Dictionary(Of Integer, String))(Function() Stubs.Unihan.ReadField("DictionaryLikeData", "kFrequency"))

        Public Function StrConv(ByVal str As String, ByVal Conversion As VB.VbStrConv, Optional ByVal LocaleID As Integer = 0) As String
            If (Conversion And VB.VbStrConv.TraditionalChinese) <> 0 Then Return sMap(str, Traditional.Value)
            If (Conversion And VB.VbStrConv.SimplifiedChinese) <> 0 Then Return sMap(str, Simplified.Value)
            Return VB.Strings.StrConv(str, Conversion, LocaleID)
        End Function

        ''' <summary>
        ''' A character takes its listed variant that kFrequency ranks most frequent (lower is more
        ''' frequent, none ranks last), itself included: 家 stays, as 傢 is rarer. On a tie the first
        ''' listed other than itself wins (会 and 药 give 會 and 藥); one without variants stays.
        ''' </summary>
        Private Function sMap(ByVal psText As String, ByVal pVariants As Dictionary(Of Integer, String)) As String
            Dim sb As New StringBuilder
            For Each ch As Char In psText
                Dim sVariants As String = Nothing
                Dim sChosen As String = Nothing
                If pVariants.TryGetValue(AscW(ch), sVariants) Then sChosen = sVariants.Split(" "c).OrderBy(AddressOf iFrequency).ThenBy(Function(v) Stubs.Unihan.CodePoint(v) = AscW(ch)).First()
                sb.Append(If(sChosen Is Nothing, ch.ToString, Char.ConvertFromUtf32(Stubs.Unihan.CodePoint(sChosen))))
            Next
            Return sb.ToString()
        End Function

        Private Function iFrequency(ByVal psUnicode As String) As Integer
            Dim sRank As String = Nothing
            Return If(Frequency.Value.TryGetValue(Stubs.Unihan.CodePoint(psUnicode), sRank), CInt(sRank), Integer.MaxValue)
        End Function
    End Module
End Namespace

Namespace DLL_DataManagement.Microsoft.VisualBasic
    Public Module VisualBasicStrConv
        Public Function StrConv(ByVal str As String, ByVal Conversion As Global.Microsoft.VisualBasic.VbStrConv, Optional ByVal LocaleID As Integer = 0) As String
            Return ChineseStrConv.StrConv(str, Conversion, LocaleID)
        End Function
    End Module
End Namespace
