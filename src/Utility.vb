' Provides a helper class that can only be built through a constructor taking a token whose SHA-1
' digest must match a stored value. The date, number, NewLine, NullToString and telephone helpers
' refuse to run until that check has set isSecuritySet. The helpers cover second-precision clock
' values, clamping numbers to a range, mapping null or DBNull to text, formatting and truncating
' strings, stripping telephone numbers and pruning old log files. Messages and caught failures
' leave through the LogMessage and LogException events, so callers must subscribe to see them.
Imports System.IO
Imports System.Text
Imports System.Security
Imports Microsoft.VisualBasic.Strings

''' <summary>
''' Each expired state directly follows its active one: Term 2 is followed by TermExpired 3, and
''' Trial 4 by TrialExpired 5.
''' </summary>
Public Enum RegistrationType
    None = 0
    Full = 1
    Term = 2
    TermExpired = 3
    Trial = 4
    TrialExpired = 5
End Enum

Public Class Utilities

#Region " Variables and Properties "

    Public Event LogMessage As EventHandler(Of LorrinixLogEventArgs)
    Public Event LogException As EventHandler(Of LorrinixExceptionEventArgs)
    ''' <summary>
    ''' Holds only the most recent result of FormatEx or Substring; each call overwrites it.
    ''' </summary>
    Private m_String As String ' temporary string variable
    ''' <summary>
    ''' Set to True only by the token constructor; a guarded method sees False only if the class was
    ''' built without that constructor.
    ''' </summary>
    Private isSecuritySet As Boolean
    ''' <summary>
    ''' Base64 text of a SHA-1 digest, compared against GenerateHashDigest of the token passed to
    ''' the constructor.
    ''' </summary>
    Private Const HASHED_TOKEN As String = "End7VRzROgCzjWL3vLgi6UgBw8k="  ' token used to gain access to methods

#End Region ' " Variables and Properties "

#Region " Public Methods "

    ''' <summary>
    ''' Private, so outside code must go through the token check below.
    ''' </summary>
    Private Sub New() 'preventing constructor 'calling from outside
    End Sub 'New

    Public Sub New(ByVal securityToken As String)
        ' The raw token is never stored; only its digest is compared, and a mismatch throws, so no
        ' instance exists with the check unset.
        If GenerateHashDigest(securityToken).Equals(HASHED_TOKEN) = True Then
            isSecuritySet = True
        Else
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
    End Sub 'New

    Private Shared Function GenerateHashDigest(ByVal value As String) As String
        ' UnicodeEncoding is UTF-16 little-endian, so the same token encoded another way would
        ' give a different digest.
        Dim converter As New UnicodeEncoding()
        Dim hasher As New System.Security.Cryptography.SHA1CryptoServiceProvider()
        Dim digest As Byte() = hasher.ComputeHash(converter.GetBytes(value))
        Return Convert.ToBase64String(digest)
    End Function 'GenerateHashDigest

    Public Function DateNow() As DateTime
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        ' Rebuilding from its parts drops milliseconds and sub-second ticks, and the result's Kind
        ' is Unspecified rather than Local.
        Dim dt As Date = DateTime.Now
        Return New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second)
    End Function 'DateNow

    Public Function DateToday() As DateTime
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        Dim dt As Date = DateTime.Now
        ' Midnight of the current local day.
        Return New DateTime(dt.Year, dt.Month, dt.Day)
    End Function 'Today

    Public Function DateStripMilliseconds(ByVal dt As DateTime) As DateTime
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        Return New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second)
    End Function 'DateStripMilliseconds

#Region " Files "

    Public Sub DeleteOldLogFiles(ByVal logLocation As DirectoryInfo, ByVal logBaseFileName As String, ByVal daysToRetain As Integer)
        Try
            If logLocation.Exists Then
                Dim logFiles() As FileInfo = logLocation.GetFiles(logBaseFileName & "*.log")
                For Each logFile As FileInfo In logFiles
                    ' The cutoff counts back from midnight today; with daysToRetain 7, a file
                    ' created before midnight seven days ago is deleted. A missing directory
                    ' deletes nothing.
                    If logFile.CreationTime < DateAdd(DateInterval.Day, -daysToRetain, Today) Then
                        logFile.Delete()
                    End If
                Next 'logFile
            End If
        Catch ex As IO.IOException
            ' IO, security and access failures are reported with the method name as sender and
            ' then swallowed, so the loop stops but the caller continues.
            RaiseEvent LogException(System.Reflection.MethodBase.GetCurrentMethod.Name, New LorrinixExceptionEventArgs(ex, System.Reflection.MethodBase.GetCurrentMethod.Name))
        Catch ex As SecurityException
            RaiseEvent LogException(System.Reflection.MethodBase.GetCurrentMethod.Name, New LorrinixExceptionEventArgs(ex, System.Reflection.MethodBase.GetCurrentMethod.Name))
        Catch ex As UnauthorizedAccessException
            RaiseEvent LogException(System.Reflection.MethodBase.GetCurrentMethod.Name, New LorrinixExceptionEventArgs(ex, System.Reflection.MethodBase.GetCurrentMethod.Name))
        Catch ex As Exception
            ' Any other failure is wrapped and rethrown rather than reported through the event.
            Throw New ArgumentException(My.Resources.Argument_DeleteLogsFailed, ex)
        End Try
    End Sub 'DeleteOldLogFiles

#End Region ' " Files "

#Region " Numbers "

    Public Function GetMaxOrMin(ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        ' Checks minValue first, so if minValue exceeds maxValue a low value gets minValue. With
        ' value 5, min 10 and max 0 the result is 10, and with value 15 it is 0.
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function 'GetMaxOrMin
    Public Function GetMaxOrMin(ByVal value As Long, ByVal minValue As Long, ByVal maxValue As Long) As Long
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function 'GetMaxOrMin
    Public Function GetMaxOrMin(ByVal value As Double, ByVal minValue As Double, ByVal maxValue As Double) As Double
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        ' A NaN value fails both comparisons and is returned unchanged.
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function 'GetMaxOrMin
    Public Function GetMaxOrMin(ByVal value As Short, ByVal minValue As Short, ByVal maxValue As Short) As Short
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function 'GetMaxOrMin
    Public Function GetMaxOrMin(ByVal value As Decimal, ByVal minValue As Decimal, ByVal maxValue As Decimal) As Decimal
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function 'GetMaxOrMin

#End Region ' " Numbers "

#Region " Strings "

    Public Function NewLine(ByVal lines As Short) As String
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        ' Zero or negative counts still give one line break; 3 gives three copies of
        ' Environment.NewLine.
        If lines < 1 Then lines = 1
        Dim sb As New System.Text.StringBuilder
        Dim i As Short
        For i = 1 To lines
            sb.Append(Environment.NewLine)
        Next 'i
        Return sb.ToString
    End Function 'NewLine

    Public Function NewLine() As String
        Return Me.NewLine(1)
    End Function 'NewLine

    Public Function NullToString(ByVal value As Object, ByVal valueIfNull As String) As String
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        Dim returnValue As String = ""
        If value Is Nothing Then
            returnValue = valueIfNull
        ElseIf TypeOf value Is DBNull Then
            returnValue = valueIfNull
        Else
            returnValue = value.ToString
        End If
        Return returnValue
    End Function 'NullToString

    Public Function NullToString(ByVal value As Object) As String
        Return NullToString(value, String.Empty)
    End Function 'NullToString

    Public Function FormatEx(ByVal text As String, ByVal maxLength As Integer, ByVal ParamArray args() As Object) As String
        'pass in text and return same text trimmed to custom length
        If text IsNot Nothing AndAlso maxLength > 0 Then
            m_String = String.Format(System.Globalization.CultureInfo.InvariantCulture, text, args)
            If m_String.Length > maxLength Then m_String = m_String.Substring(0, maxLength)
        Else
            m_String = String.Empty
        End If
        Return m_String
    End Function 'FormatEx

    Public Function Substring(ByVal text As String, ByVal maxLength As Integer) As String
        ' The literal 0 is passed ByRef, so the truncation count is discarded.
        Return Me.Substring(text, maxLength, 0)
    End Function 'Substring

    Public Function Substring(ByVal text As String, ByVal maxLength As Integer, ByRef countTruncated As Integer) As String
        ' Whitespace-only text returns empty rather than the original spaces.
        If text Is Nothing OrElse text.Trim.Length = 0 Then Return String.Empty
        m_String = text
        ' A maxLength of zero or less means no limit. When text is cut, countTruncated is
        ' increased by one instead of being reset, so one counter can total many calls.
        If maxLength > 0 AndAlso m_String.Length > maxLength Then
            m_String = m_String.Substring(0, maxLength)
            countTruncated += 1
        End If
        Return m_String
    End Function 'Substring

#End Region ' " Strings "

#Region " Telephone Numbers "

    Public Function CleanTelephoneNumber(ByVal telephoneNumber As String) As String
        ' The defaults keep digits only and raise the log event.
        Return Me.CleanTelephoneNumber(telephoneNumber, True, True)
    End Function 'CleanTelephoneNumber

    Public Function CleanTelephoneNumber(ByVal telephoneNumber As String, ByVal numericOnly As Boolean) As String
        Return Me.CleanTelephoneNumber(telephoneNumber, numericOnly, True)
    End Function 'CleanTelephoneNumber

    Public Function CleanTelephoneNumber(ByVal telephoneNumber As String, ByVal numericOnly As Boolean, ByVal raiseLogEvent As Boolean) As String
        If Not (isSecuritySet) Then
            Throw New ArgumentException(My.Resources.Argument_SecurityNotSet)
        End If
        Dim sb As StringBuilder = New StringBuilder
        For Each c As Char In telephoneNumber.ToCharArray
            Select Case c
                ' Digits are always kept. For example "+1 (234) 56-78" becomes "12345678", or
                ' "+12345678" when numericOnly is False.
                Case "0"c To "9"c
                    sb.Append(c)
                ' These dial-string symbols are kept only when numericOnly is False; spaces,
                ' brackets and dashes always fall to Case Else and are dropped.
                Case "!"c, "#"c, "*"c, "+"c, ","c, ";"c, "?"c, "L"c, "P"c, "T"c, "W"c
                    If numericOnly = False Then
                        sb.Append(c)
                    End If
                Case Else
                    'do nothing
            End Select
        Next c
        If raiseLogEvent Then
            ' Logs the raw input next to the cleaned result.
            RaiseEvent LogMessage(Me, New LorrinixLogEventArgs("Telephone number to clean " & telephoneNumber & " numeric only " & numericOnly & " cleaned " & sb.ToString.Trim & " (" & System.Reflection.MethodBase.GetCurrentMethod.Name & ")"))
        End If
        Return sb.ToString.Trim
    End Function 'CleanTelephoneNumber

#End Region ' " Telephone Numbers "

    Public Sub LogVersion()
        ' Reads the version of the assembly containing this class, formatted with the invariant
        ' culture.
        Dim version As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "Version {0}", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version)
        RaiseEvent LogMessage(Me, New LorrinixLogEventArgs(version))
    End Sub

#End Region ' " Public Methods "

End Class 'Utilities
