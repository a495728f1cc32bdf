Imports System.Collections.ObjectModel
Imports System.Globalization
Imports ICSharpCode.SharpZipLib.BZip2

''' <summary>
''' Stand-in for the PinYinConverter's ChineseChar, with only the members that clsItemManagement calls.
''' It reads the Unihan readings (kMandarin) and stroke counts (kTotalStrokes) that Debian's
''' unicode-data package installs in /usr/share/unicode.
''' </summary>
Public Class ChineseChar
    Private Shared mReading As Dictionary(Of Char, String)
    Private Shared mStroke As Dictionary(Of Char, Short)

    Private mChar As Char

    Public Sub New(ByVal ch As Char)
        If Not IsValidChar(ch) Then Throw New NotSupportedException("No reading for " & ch)
        mChar = ch
    End Sub

    ''' <summary>
    ''' True when ch has a Mandarin reading.
    ''' </summary>
    Public Shared Function IsValidChar(ByVal ch As Char) As Boolean
        load()
        Return mReading.ContainsKey(ch)
    End Function

    Public ReadOnly Property StrokeNumber() As Short
        Get
            Dim i As Short = -1
            mStroke.TryGetValue(mChar, i)
            Return i
        End Get
    End Property

    ''' <summary>
    ''' The readings in capitals, each followed by its tone digit (5 for the neutral tone), the main one
    ''' first: 当 gives DANG1.
    ''' </summary>
    Public ReadOnly Property Pinyins() As ReadOnlyCollection(Of String)
        Get
            Dim al As New List(Of String)
            For Each sReading As String In mReading(mChar).Split(" "c)
                Dim iTone As Integer = 5
                Dim sb As New System.Text.StringBuilder
                For Each c As Char In sReading.Normalize(System.Text.NormalizationForm.FormD)
                    Select Case AscW(c)
                        Case &H304 : iTone = 1
                        Case &H301 : iTone = 2
                        Case &H30C : iTone = 3
                        Case &H300 : iTone = 4
                        Case &H308 : sb.Length -= 1 : sb.Append("V")
                        Case Else
                            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(Char.ToUpperInvariant(c))
                    End Select
                Next
                al.Add(sb.ToString & iTone)
            Next
            Return al.AsReadOnly
        End Get
    End Property

    Private Shared Sub load()
        If mReading IsNot Nothing Then Return
        Dim dReading As New Dictionary(Of Char, String)
        Dim dStroke As New Dictionary(Of Char, Short)
        For Each sFile As String In {"Unihan_Readings.txt.bz2", "Unihan_IRGSources.txt.bz2"}
            Using sr As New System.IO.StreamReader(New BZip2InputStream(System.IO.File.OpenRead("/usr/share/unicode/" & sFile)))
                Dim sLine As String = sr.ReadLine
                While sLine IsNot Nothing
                    Dim a() As String = sLine.Split(ControlChars.Tab)
                    ' Only characters of the Basic Multilingual Plane fit in a Char.
                    If a.Length = 3 AndAlso a(0).Length = 6 AndAlso (a(1) = "kMandarin" Or a(1) = "kTotalStrokes") Then
                        Dim ch As Char = ChrW(Convert.ToInt32(a(0).Substring(2), 16))
                        If a(1) = "kMandarin" Then
                            dReading(ch) = a(2)
                        Else
                            dStroke(ch) = Short.Parse(a(2).Split(" "c)(0))
                        End If
                    End If
                    sLine = sr.ReadLine
                End While
            End Using
        Next
        mStroke = dStroke
        mReading = dReading
    End Sub

End Class
