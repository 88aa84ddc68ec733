Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Public Class clsMisc

    ''' <summary>
    ''' Given a json key/value pair as a string
    ''' </summary>
    Public Shared Function JsonKV(ValueName As String, ValueObject As Object) As String
        ' The name is not escaped, so it must already be valid JSON string text; JsonKV("n", 5)
        ' gives "n":5.
        Return """" & ValueName & """:" & JsonFormat(ValueObject, False)
    End Function

    ''' <summary>
    ''' Given a value, check to see what type of value and format appropriately
    ''' </summary>
    Public Shared Function JsonFormat(X As Object, Optional ForceAsText As Boolean = False) As String
        If X Is Nothing Then
            Return "null"
        ElseIf TypeOf X Is Boolean Then
            Return IIf(CBool(X), "true", "false")
        ElseIf IsNumeric(X) And Not ForceAsText And Not TypeOf X Is String Then
            Return Convert.ToString(X, Globalization.CultureInfo.InvariantCulture)
        Else
            ' force any content to be escaped json
            Return JsonConvert.ToString(CStr(X))
        End If
    End Function

    ''' <summary>
    ''' Given a value, check to see what type of value and format appropriately
    ''' </summary>
    Private Function CsvFormat(X As Object) As String
        If X Is Nothing Then
            Return ""
        ElseIf X Is Nothing Or X Is DBNull.Value Then
            Return ""
        ElseIf IsDate(X) And X.GetType.ToString <> "System.String" Then
            Return Format(CDate(X), "yyyy-MM-dd HH:mm:ss")
        Else
            ' strip the separator from the text
            Return Replace(CStr(X), ",", "")
        End If
    End Function


    ''' <summary>
    ''' Given a value, check to see what type of value and format appropriately
    ''' </summary>
    Private Function TsvFormat(X As Object) As String
        If X Is Nothing Then
            Return ""
        ElseIf IsDate(X) And X.GetType.ToString <> "System.String" Then
            Return Format(CDate(X), "yyyy-MM-dd HH:mm:ss")
        Else
            ' strip the separator from the text
            Return Replace(CStr(X), vbTab, "")
        End If
    End Function


    ''' <summary>
    ''' Given a value, check to see what type of value and format appropriately
    ''' </summary>
    Public Shared Function XmlFormat(X As Object) As String
        If X Is Nothing Then
            Return ""
        ElseIf X Is Nothing Or X Is DBNull.Value Then
            Return ""
        ElseIf IsNumeric(X) Then
            Return Convert.ToString(X, Globalization.CultureInfo.InvariantCulture)
        ElseIf IsDate(X) And Not X.GetType.ToString = "System.String" Then ' isdate returns true for text sometimes
            ' assume xsd:dateTime & xsd:time types (not xsd:date)
            Return Format(CDate(X), "yyyy-MM-dd") & "T" & Format(CDate(X), "HH:mm:ss")
        Else
            ' force any content to be escaped xml
            Return Security.SecurityElement.Escape(CStr(X))
        End If
    End Function

    ''' <summary>
    ''' Given a boolean value in text, convert it
    ''' </summary>
    Public Shared Function BoolVal(X As String) As Boolean
        ' LCase turns Nothing into an empty string, so Nothing gives False, as does any unlisted
        ' text such as "no" or " yes".
        Select Case LCase(X)
            Case "1", "y", "yes", "t", "true"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' check if we have a approximately valid email
    ''' </summary>
    Public Shared Function ValidateEmailAddress(X As String) As Boolean
        ' just check if all caps contains @, one period followed by letters
        X = UCase(X)
        ' Upper-casing first lets the pattern list only A-Z; the last label must be 2 or more
        ' letters.
        If Regex.IsMatch(X, "^[A-Z0-9._%+-]+@[A-Z0-9.-]+\.[A-Z]{2,}$") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' this method remove the common characters which could be confused with other charters when viewed by a client
    ''' </summary>
    Public Shared Function GenerateRandomCode(Optional CharLength As Integer = 10) As String
        ' A CharLength of zero or less skips the loop and returns an empty string.
        Dim result As String = ""
        ' only capitals because codes are typically written out on paper
        Dim chars As String = "BCDFGHJKLMNPQRSTVWXYZ23456789"
        Using r As New System.Security.Cryptography.RNGCryptoServiceProvider()
            Dim buffer(3) As Byte
            For i As Integer = 1 To CharLength
                r.GetBytes(buffer)
                ' Four random bytes give 0 to 4294967295; Mod 29 maps that to an index 0 to 28.
                Dim place As Integer = CInt(BitConverter.ToUInt32(buffer, 0) Mod CUInt(chars.Length))
                result += chars.Substring(place, 1)
            Next
        End Using
        Return result
    End Function

    ''' <summary>
    ''' generate a MD5 string from text; length is always 32
    ''' </summary>
    Public Shared Function MD5HashText(SourceText As String, Optional ForceLowerCase As Boolean = True) As String
        Try
            ' Lower-casing by default makes "ABC" and "abc" hash the same.
            If ForceLowerCase Then SourceText = LCase(SourceText)

            Dim enc = New System.Text.UTF8Encoding
            Dim myByte As Byte() = enc.GetBytes(SourceText)
            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
            Dim result As Byte() = md5.ComputeHash(myByte)
            md5.Dispose()

            Dim myhash As String = ""
            For Each x In result
                ' Each of the 16 bytes gives two hex digits, hence 32 characters.
                myhash &= x.ToString("x2")
            Next

            Return myhash
        Catch ex As Exception
            ' Any failure returns an empty string instead of throwing.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' check if an Origin header is empty (the caller is no web page) or names a page of this machine
    ''' </summary>
    Public Shared Function IsLocalOrigin(Origin As String) As Boolean
        Dim originUri As Uri = Nothing
        Return Origin = "" OrElse (Uri.TryCreate(Origin, UriKind.Absolute, originUri) AndAlso originUri.IsLoopback)
    End Function

    ''' <summary>
    ''' generate a unique id without dashes; length is always 32
    ''' </summary>
    Public Shared Function GenerateId() As String
        ' The default GUID text is 36 characters; removing the 4 dashes leaves 32 hex digits.
        Return Replace(System.Guid.NewGuid().ToString(), "-", "")
    End Function

    ''' <summary>
    ''' given a string value wrap single quotes around and replace inside quotes with two single quotes 
    ''' </summary>
    Public Shared Function SQLT(X As String) As String
        ' Doubling keeps an embedded quote inside the literal: it's becomes 'it''s'.
        Return "'" & Replace(X, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' given a Instrument name from the web app, sanitize it from the user perspective 
    ''' </summary>
    Public Shared Function MapInstrumentNameInbound(X As String) As String
        ' Only one leading period is removed, so "..A" gives ".A"; Nothing throws here.
        If X.StartsWith(".") Then
            Return X.Substring(1)
        Else
            Return X
        End If
    End Function

End Class
