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

        Public Function StrConv(ByVal str As String, ByVal Conversion As VB.VbStrConv, Optional ByVal LocaleID As Integer = 0) As String
            If (Conversion And VB.VbStrConv.TraditionalChinese) <> 0 Then Return sMap(str, Traditional.Value)
            If (Conversion And VB.VbStrConv.SimplifiedChinese) <> 0 Then Return sMap(str, Simplified.Value)
            Return VB.Strings.StrConv(str, Conversion, LocaleID)
        End Function

        ''' <summary>
        ''' A character keeps itself when it is one of its own variants (后 in traditional script),
        ''' else takes its first listed variant (药 gives 藥); one without a variant stays.
        ''' </summary>
        Private Function sMap(ByVal psText As String, ByVal pVariants As Dictionary(Of Integer, String)) As String
            Dim sb As New StringBuilder
            For Each ch As Char In psText
                Dim sVariants As String = Nothing
                If pVariants.TryGetValue(AscW(ch), sVariants) AndAlso Not sVariants.Contains("U+" & Hex(AscW(ch))) Then
                    sb.Append(Char.ConvertFromUtf32(Stubs.Unihan.CodePoint(sVariants.Split(" "c)(0))))
                Else
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString()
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
