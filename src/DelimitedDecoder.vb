Imports System
Imports System.IO
Imports System.Text

''' <summary> This decodes data in delimited format. </summary>
'''<remarks>
''' This class decodes a file of data with one record per line,
''' fields are separated using a single character.
'''</remarks>
Public Class DelimitedDecoder

    Public Const SEPARATOR_COMMA As Char = ","c
    Public Const SEPARATOR_TAB As Char = ControlChars.Tab
    Public Const SEPARATOR_SPACE As Char = " "c

    Private separatorChar As Char


    ''' <summary> Create a decoder of delimited data. </summary>
    Sub New(ByVal separator As Char)
        separatorChar = separator
    End Sub

    ''' <summary> Decode the data from a source file. </summary>
    ''' <param name="file">The source file.</param>
    ''' <param name="size">The number of lines to read.</param>
    ''' <param name="maxColumns">Output: the maximum number of columns found.</param>
    ''' <returns>The data in the file as an ArrayList of records.</returns>
    ''' <remarks>The fully qualified name of the file to read.</remarks>
    Public Function decode(ByVal file As FileInfo, ByVal size As Integer, ByRef maxColumns As Integer) As ArrayList
        Dim lineCount As Integer = 0
        Dim line As String = ""
        Dim lines As New StringBuilder("")

        Dim f As StreamReader = file.OpenText()
        While f.Peek() > -1 And (lineCount < size Or size < 0)
            line = f.ReadLine()
            If line.Trim.Length > 0 Then
                lines.Append(line)
                lines.Append(vbNewLine)
                lineCount += 1
            End If
        End While
        f.Close()

        Return Me.decode(lines.ToString, size, maxColumns)
    End Function

    ''' <summary> Decode the data from a source string. </summary>
    ''' <param name="data">The string to process.</param>
    ''' <param name="size">The number of lines to read.</param>
    ''' <returns>The data in the file as an ArrayList of records.</returns>
    ''' <param name="maxColumns">Output: the maximum number of columns found.</param>
    Public Function decode(ByVal data As String, ByVal size As Integer, ByRef maxColumns As Integer) As ArrayList
        Dim records As New ArrayList
        Dim record As New ArrayList
        Dim i As Integer = 0
        Dim start As Integer = 0
        Dim remaining As Integer = size
        Dim lastColumns As Integer = 0
        Dim previousOK As Boolean = True

        While i < data.Length And remaining <> 0
            Select Case data(i)
                Case """"                    ' quoted
                    start = i + 1
                    ' On return, i sits on the closing quote, and the increment below steps past
                    ' it.
                    record.Add(getNextQuotedCell(start, data))
                    i = start
                Case vbLf                  ' ignore
                Case vbCr                  ' end record
                    ' A separator just before the line end adds a final empty cell, so "a,b,"
                    ' gives three cells.
                    If i > 0 AndAlso data(i - 1) = Me.separatorChar Then
                        record.Add("")
                    End If
                    previousOK = False

                    If maxColumns < record.Count Then
                        maxColumns = record.Count
                    End If

                    If record.Count > 0 Then
                        Dim j As Integer = 0
                        ' Records whose cells are all empty are dropped but still count toward
                        ' size.
                        Dim hasData As Boolean = False
                        For j = 0 To record.Count - 1
                            If record(j).length > 0 Then
                                hasData = True
                                Exit For
                            End If
                        Next

                        If hasData Then
                            records.Add(record)
                        End If
                        record = New ArrayList

                        lastColumns = 1
                        remaining -= 1
                    End If

                Case Me.separatorChar
                    ' An empty cell is added only for a separator at the start, after a line end
                    ' or after another separator. With spaces, "a  b" gives "a", "", "b". A
                    ' separator that is the final character adds nothing.
                    If i + 1 < data.Length Then
                        If i = 0 OrElse data(i - 1) = Me.separatorChar OrElse data(i - 1) = vbCr OrElse data(i - 1) = vbLf Then
                            record.Add("")
                        End If
                    End If

                Case Else                            ' simple data item
                    start = i
                    record.Add(Me.getNextUnquotedCell(start, data))
                    ' i is left one before the delimiter so the increment lands on it and the
                    ' separator or vbCr case handles it.
                    i = start
            End Select

            lastColumns -= 1
            i += 1
        End While

        ' A last record with no line end is kept too.
        If previousOK Or record.Count > 0 Then
            If maxColumns < record.Count Then
                maxColumns = record.Count
            End If
            records.Add(record)
        End If
        Return records
    End Function

    ''' <summary> Find the delimiter that ends this cell. </summary>
    ''' <param name="index">The starting index of the cell.
    ''' Assumed to be at the start of an unquoted cell.</param>
    ''' <param name="data">The source string.</param>
    ''' <returns>The contents of the next cell.</returns>
    Private Function getNextUnquotedCell(ByRef index As Integer, ByVal data As String) As String
        Dim cell As String = ""
        Dim delim As Integer
        Dim startIndex As Integer = index

        Dim endDetected As Boolean = False
        ' find the nearest separator, assume that literal quotes (")
        ' may appear in an unquoted string, so we only search for a
        ' quote after the start of a string has already been identified.
        Dim endOfRecordMarker As Integer = data.IndexOf(vbCr, startIndex)
        delim = data.IndexOf(Me.separatorChar, startIndex)
        If (endOfRecordMarker > 0) And (endOfRecordMarker <= delim) Then
            delim = endOfRecordMarker
            endDetected = True
        End If

        If delim < 0 Then               ' no separator left, the cell ends the record
            If endOfRecordMarker < 0 Then   ' or ends the data
                endOfRecordMarker = data.Length
            End If
            cell = data.Substring(startIndex, endOfRecordMarker - startIndex)
            delim = endOfRecordMarker
        Else
            cell = data.Substring(startIndex, delim - startIndex)
        End If
        index = delim - 1
        Return cell
    End Function

    ''' <summary> Find the closing quote at the end of this cell. </summary>
    ''' <param name="index">The starting index of the cell.
    ''' Assumed to be one past the opening quote.</param>
    ''' <param name="data">The source string.</param>
    ''' <returns>The contents of the next cell.</returns>
    Private Function getNextQuotedCell(ByRef index As Integer, ByVal data As String) As String
        Dim cell As String = ""
        Dim startIndex As Integer = index
        Dim quote As Integer = startIndex
        Dim detected As Boolean = False

        While Not detected
            ' find the next quote char. If it is followed by another
            ' quote, this is a literal quote to be included in the
            ' data string. Otherwise it is the end of the data item.
            quote = data.IndexOf("""", startIndex)
            ' For an unterminated quote, or a quote as the last character, the cell takes the rest
            ' of the data. For an unterminated quote, index is then placed so the caller's next
            ' step lands on the final carriage return of CRLF-ended data, which still ends the record.
            If quote < 0 Or quote >= data.Length - 1 Then
                If quote < 0 Then
                    cell &= data.Substring(startIndex)
                    quote = data.Length - vbNewLine.Length - 1
                Else
                    cell &= data.Substring(startIndex, data.Length - 1 - startIndex)
                End If
                detected = True
            ElseIf data(quote + 1) = """" Then
                ' Keeps the first quote of the pair and skips the second.
                cell = cell & data.Substring(startIndex, quote - startIndex + 1)
                startIndex = quote + 2
            Else
                cell &= data.Substring(startIndex, quote - startIndex)
                detected = True
            End If
        End While
        index = quote
        Return cell
    End Function

End Class
