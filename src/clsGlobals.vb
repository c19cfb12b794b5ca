' Shared helpers that turn fixed-width text fields into fragments spliced straight into SQL
' statements, plus the one shared SQL Server connection. Each StringtoX function trims its input
' and returns text ready to concatenate: quoted strings, bare numbers, or 0/1 bits. Blank input,
' or input that fails to parse, gives a fixed default value rather than an error reaching the
' caller. connectSQL creates the connection in cnLORRALOR on first use and reopens it when closed,
' so every caller shares one connection object.
Imports System.Data.SqlClient

Public Class clsGlobals
    ' Variables
    Public Shared cnLORRALOR As SqlConnection

    ''' <summary>
    ''' Returns bare numeric text with no quotes. Blank or non-numeric input gives "0", and so does
    ''' an unknown format. The "n.m" formats read an implied decimal point, so "0001250" with "5.2"
    ''' becomes "00012.50" and returns "12.5". Because the value is trimmed first, a shorter digit
    ''' string makes Substring throw, and the catch returns "0".
    ''' </summary>
    Public Shared Function StringtoNumber(ByVal Value As String, ByVal Format As String) As String
        Dim strValue As String = Trim(Value)
        Try
            If strValue.Length = 0 Or IsNumeric(strValue) = False Then
                Return "0"
            End If

            ' Process by format that is requested.  These formats come from the Access queries.
            Select Case Format
                Case "9"
                    Dim nValue As Long
                    ' CLng rounds any fractional input to a whole number.
                    nValue = CLng(strValue)
                    Return nValue.ToString
                Case "3.2"
                    Dim dblValue As Double
                    dblValue = CDbl(strValue.Substring(0, 3) & "." & strValue.Substring(3, 2))
                    Return dblValue.ToString
                Case "5.2"
                    Dim dblValue As Double
                    dblValue = CDbl(strValue.Substring(0, 5) & "." & strValue.Substring(5, 2))
                    Return dblValue.ToString
                Case "8.3"
                    Dim dblValue As Double
                    dblValue = CDbl(strValue.Substring(0, 8) & "." & strValue.Substring(8, 3))
                    Return dblValue.ToString
                Case Else
                    Return "0"
            End Select
        Catch excError As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Returns a quoted year-month-day literal with no zero padding, so single-digit months and
    ''' days come out as one digit. Blank input, an unknown format, or an unparseable value falls
    ''' back to the fixed literal date.
    ''' </summary>
    Public Shared Function StringtoDate(ByVal Value As String, ByVal Format As String) As String
        Dim strValue As String = Trim(Value)
        Dim dtDate As DateTime
        Try
            If strValue.Length = 0 Then
                dtDate = #1/1/1900#
            Else
                ' Process by format that is requested.  These formats come from the Access queries.
                Select Case Format
                    Case "yyyymmdd"
                        dtDate = CDate(strValue.Substring(0, 4) & "/" & strValue.Substring(4, 2) & "/" & _
                                       strValue.Substring(6, 2) & " 00:00:00")
                    Case Else
                        dtDate = #1/1/1900#
                End Select
            End If

        Catch excError As Exception
            dtDate = #1/1/1900#
        End Try
        Return "'" & dtDate.Year.ToString & "-" & dtDate.Month.ToString & "-" & _
               dtDate.Day.ToString & "'"
    End Function

    ''' <summary>
    ''' Returns unquoted text with a leading space and no zero padding. For example, "093005" gives
    ''' " 9:30:5", and blank or failed input gives " 0:0:0".
    ''' </summary>
    Public Shared Function StringtoTime(ByVal Value As String, ByVal Format As String) As String
        Dim strValue As String = Trim(Value)
        Dim dtDate As DateTime
        Try
            If strValue.Length = 0 Then
                dtDate = #1/1/1900#
            Else
                ' Process by format that is requested.  These formats come from the Access queries.
                Select Case Format
                    Case "hhmmss"
                        dtDate = CDate("01/01/1900 " & strValue.Substring(0, 2) & ":" & _
                                       strValue.Substring(2, 2) & ":" & strValue.Substring(4, 2))
                    Case Else
                        dtDate = #1/1/1900#
                End Select
            End If

        Catch excError As Exception
            dtDate = #1/1/1900#
        End Try
        Return " " & dtDate.Hour.ToString & ":" & dtDate.Minute.ToString & ":" & _
               dtDate.Second.ToString
    End Function

    ''' <summary>
    ''' Wraps the trimmed value in single quotes and doubles any embedded quote, so O'Neil becomes
    ''' 'O''Neil'. A Nothing value throws on .Length, and the catch returns ''.
    ''' </summary>
    Public Shared Function StringtoSQL(ByVal Value As String) As String
        Try
            If Value.Length = 0 Then
                Return "''"
            Else
                Return "'" & Replace(Trim(Value), "'", "''") & "'"
            End If
        Catch excError As Exception
            Return "''"
        End Try
    End Function

    ''' <summary>
    ''' Uses the same quote doubling as StringtoSQL, but without the surrounding quotes, for text
    ''' that is embedded inside a larger literal.
    ''' </summary>
    Public Shared Function StringtoString(ByVal Value As String) As String
        Try
            If Value.Length = 0 Then
                Return ""
            Else
                Return Replace(Trim(Value), "'", "''")
            End If
        Catch excError As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Quotes, slashes, dashes and spaces are stripped, then the first ten characters are laid out
    ''' as a phone number. For example, "555/123-4567" gives '(555) 123-4567'. Anything after ten
    ''' characters is dropped. Fewer than ten characters makes Substring throw, and the default is
    ''' returned.
    ''' </summary>
    Public Shared Function StringtoPhone(ByVal Value As String) As String
        Dim strPhone As String = Replace(Replace(Replace(Replace(Trim(Value), "'", ""), "/", ""), "-", ""), " ", "")
        Try
            If Value.Length = 0 Then
                Return "'(000) 000-0000'"
            Else
                Return "'(" & strPhone.Substring(0, 3) & ") " & strPhone.Substring(3, 3) & _
                    "-" & strPhone.Substring(6, 4) & "'"
            End If
        Catch excError As Exception
            Return "'(000) 000-0000'"
        End Try
    End Function

    ''' <summary>
    ''' The comparison is exact: case-sensitive and untrimmed. So with "G", only "G" gives "1",
    ''' while "g" or " G" give "0".
    ''' </summary>
    Public Shared Function StringtoBit(ByVal Value As String, ByVal TrueValue As String) As String
        Try
            If Value.Length = 0 Then
                Return "0"
            Else
                If Value = TrueValue Then
                    Return "1"
                Else
                    Return "0"
                End If
            End If
        Catch excError As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' After quotes and dashes are removed, "12345" gives '12345-0000' and "123456789" gives
    ''' '12345-6789'. Blank input or any other length gives '00000-0000'.
    ''' </summary>
    Public Shared Function StringtoZip(ByVal Value As String) As String
        Dim strZip As String = Replace(Replace(Trim(Value), "'", ""), "-", "")
        Try
            If Value.Length = 0 Then
                Return "'00000-0000'"
            ElseIf strZip.Length = 5 Then
                Return "'" & strZip.Substring(0, 5) & "-0000'"
            ElseIf strZip.Length = 9 Then
                Return "'" & strZip.Substring(0, 5) & "-" & strZip.Substring(5, 4) & "'"
            Else
                Return "'00000-0000'"
            End If
        Catch excError As Exception
            Return "'00000-0000'"
        End Try
    End Function

    ''' <summary>
    ''' Splits at the first comma, after quotes are doubled. Element 0 always receives the last
    ''' name: with LastNameFirst, "Smith, John" gives 'Smith' and 'John'. With it False, "John,
    ''' Smith" gives the same pair. Text with no comma goes wholly into element 0, with '' in
    ''' element 1. Blank input leaves both elements as empty, unquoted strings.
    ''' </summary>
    Public Shared Function StringtoName(ByVal Value As String, ByVal LastNameFirst As Boolean) As String()
        ' Variables
        Dim strTrim As String = Replace(Trim(Value), "'", "''")
        Dim strReturn(1) As String
        strReturn(0) = "" : strReturn(1) = ""

        Try
            If strTrim.Length <> 0 Then
                ' Try to find a separator of a comma.
                If InStr(strTrim, ",") <> 0 Then
                    If LastNameFirst = True Then
                        strReturn(0) = "'" & Trim(strTrim.Substring(0, strTrim.IndexOf(","))) & "'"
                        strReturn(1) = "'" & Trim(strTrim.Substring(strTrim.IndexOf(",") + 1)) & "'"
                    Else
                        strReturn(1) = "'" & Trim(strTrim.Substring(0, strTrim.IndexOf(","))) & "'"
                        strReturn(0) = "'" & Trim(strTrim.Substring(strTrim.IndexOf(",") + 1)) & "'"
                    End If
                Else
                    ' No separator.
                    strReturn(0) = "'" & strTrim & "'"
                    strReturn(1) = "''"
                End If
            End If
        Catch excError As Exception

        End Try

        ' Return the results.
        Return strReturn
    End Function

    ''' <summary>
    ''' The single shared connection is created on first use, from the connection string RXDATASQL
    ''' in the program's config file, and opened only when Closed. Open failures are swallowed, so
    ''' callers get the connection back in whatever state it is in.
    ''' </summary>
    Public Shared Function connectSQL() As SqlConnection
        ' This function will ensure a good connection to the SQL server and return it to the caller.
        Try
            If cnLORRALOR Is Nothing Then
                cnLORRALOR = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("RXDATASQL").ConnectionString)
            End If
            ' Readers opened with CommandBehavior.CloseConnection close this shared connection
            ' when they close. This check reopens it on the next call. A connection in any state
            ' other than Closed is returned as it is.
            If cnLORRALOR.State = ConnectionState.Closed Then cnLORRALOR.Open()
        Catch excError As Exception
        End Try

        ' Return the SqlServer object.
        Return cnLORRALOR
    End Function

End Class
