' Stand-in support: reads Debian's unicode-data Unihan files for the ChineseChar and StrConv
' stand-ins in this folder. Not part of DLL_DataManagement.
Imports System.IO
Imports ICSharpCode.SharpZipLib.BZip2

Namespace Stubs
    Friend Module Unihan
        Public Const Folder As String = "/usr/share/unicode"

        ''' <summary>
        ''' The values of one Unihan field, by code point, from one of the Unihan_*.txt.bz2 files.
        ''' Lines read "U+4E2D&lt;tab&gt;kTotalStrokes&lt;tab&gt;4".
        ''' </summary>
        Public Function ReadField(ByVal psFile As String, ByVal psField As String) As Dictionary(Of Integer, String)
            Dim values As New Dictionary(Of Integer, String)
            Using reader As New StreamReader(New BZip2InputStream(File.OpenRead(Path.Combine(Folder, "Unihan_" & psFile & ".txt.bz2"))))
                Dim sLine As String = reader.ReadLine()
                Do While sLine IsNot Nothing
                    Dim parts() As String = sLine.Split(ControlChars.Tab)
                    If parts.Length = 3 AndAlso parts(1) = psField Then values(CodePoint(parts(0))) = parts(2)
                    sLine = reader.ReadLine()
                Loop
            End Using
            Return values
        End Function

        ''' <summary>
        ''' "U+4E2D" gives &amp;H4E2D.
        ''' </summary>
        Public Function CodePoint(ByVal psUnicode As String) As Integer
            Return Convert.ToInt32(psUnicode.Substring(2), 16)
        End Function
    End Module
End Namespace
