Imports rdHash

Public Class rdBD
    ''' <summary>
    ''' Tries each minute offset from -1 through iSchedulerTimeout and stops at the first key that
    ''' matches. An empty key returns False, but a key that matches no offset throws.
    ''' </summary>
    Friend Shared Function bVerifyScheduler(ByVal sSchedulerKey As String, _
                                            ByVal iSchedulerTimeout As Integer, _
                                            ByVal sPassKey As String) As Boolean
        If String.IsNullOrEmpty(sSchedulerKey) Then Return False

        ' Offset -1 is the key for one minute ahead. A timeout of 5 checks seven keys, and a
        ' timeout below -1 checks none.
        For i As Integer = -1 To iSchedulerTimeout
            If sSchedulerKey = sGetSchedulerKey(i, sPassKey) Then Return True
        Next

        Throw New Exception("The rdSchedulerKey is invalid.")
    End Function

    Friend Shared Function sGetSchedulerKey(ByVal nAge As Integer, _
                                            ByVal sPassKey As String) As String

        ' nAge counts minutes back from the current UTC time, so the key changes each minute.
        Dim sSchedulerKey As String = Format(Now().ToUniversalTime.AddMinutes(-nAge), "yyyyMMddhhmm")
        sSchedulerKey = GenerateHash(sSchedulerKey & sPassKey)
        Return sSchedulerKey
    End Function

    Friend Shared Function sGetSchedulerKeyNoTimeZone(ByVal nAge As Integer, _
                                                      ByVal sPassKey As String) As String

        ' Works like sGetSchedulerKey but uses local time, so the two agree only where local time
        ' equals UTC.
        Dim sSchedulerKey As String = Format(Now().AddMinutes(-nAge), "yyyyMMddhhmm")
        sSchedulerKey = GenerateHash(sSchedulerKey & sPassKey)
        Return sSchedulerKey
    End Function


    Friend Shared Function GenerateHash(ByVal sRawKey As String) As String
        Dim hashvalue As New rdHashValue
        Dim byBuffer As Byte() = hashvalue.HashToByteArray(sRawKey)
        Dim sb As New System.Text.StringBuilder

        ' Writes two lowercase hex digits for each byte.
        For nCount As Integer = 0 To byBuffer.Length - 1
            sb.Append(byBuffer(nCount).ToString("x2"))
        Next

        ' More than 20 hex digits means the hash gave at least 11 bytes.
        If sb.Length > 20 Then
            Return FormatHash(sb.ToString())
        Else
            Throw New System.Exception("License file key serial number could not be generated.")
        End If
    End Function
    ''' <summary>
    ''' Dashes overwrite characters rather than being inserted. After the first dash at index 4, the
    ''' gaps alternate 6 and 5, so dashes fall at 4, 10, 15, 21, 26, 32 and 37.
    ''' </summary>
    Private Shared Function FormatHash(ByVal sHash As String) As String
        Dim iArray() As Char = sHash.ToCharArray
        Dim iWork As Integer = 4
        Dim nValue As Integer = iWork

        For nCount As Integer = 0 To iArray.Length - 1
            ' The final character is never replaced, so the result never ends with a dash.
            If nCount = nValue AndAlso nCount <> iArray.Length - 1 Then
                iArray(nCount) = "-"c
                Select Case iWork
                    Case 4, 5
                        iWork = 6
                    Case Else
                        iWork = 5
                End Select
                nValue += iWork
            End If
        Next
        Dim sOut As New String(iArray)
        Return sOut.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Friend Shared Function sGetSchedulerKeyV10(ByVal nAge As Integer) As String

        ' Uses local time and no pass key. Each Substring(3, 10) throws if the number's text is
        ' shorter than 13 characters.
        Dim dWork As Double = CDbl(Format(Now().AddMinutes(-nAge), "hhmmddMMyyyy"))
        dWork = dWork ^ 2 / Math.PI
        Dim sWork As String = dWork.ToString.Substring(3, 10)
        ' Cubes the already transformed value, not the original time.
        dWork = dWork ^ 3 / Math.PI
        sWork &= dWork.ToString.Substring(3, 10)
        ' Removes exponent marks, signs and either decimal separator, so the result can be shorter
        ' than 20 characters.
        sWork = sWork.Replace("E", String.Empty).Replace("+", String.Empty).Replace(".", String.Empty).Replace(",", String.Empty).Replace("-", String.Empty)

        Return sWork
    End Function

End Class
