Imports Microsoft.Win32
Imports System.Globalization

Namespace SPF
''' <summary>
''' Represents a date format that can be used to display different dates in different Timezones.
''' Date values are always stored in the server timezone (UTC). Local instances are converted on the fly when needed.
''' </summary>
''' <remarks></remarks>
Public Class SPFDate
    Implements ICloneable
    Implements IComparable

    '''<summary>The string date format for the short date used for the server.</summary>
    Public Shared SPFShortDateOnlyFormat As String = "yyyy/MM/dd"

    '''<summary>The string date format for the short date used for the server.</summary>
    Public Shared SPFShortDateFormat As String = "yyyy/MM/dd-HH:mm:ss"

    '''<summary>The string date format for the long date used for the server.</summary>
    Public Shared SPFLongDateFormat As String = "yyyy/MM/dd-HH:mm:ss:fff"

    '''<summary>Array containing possible date formats to convert from a string.</summary>
    Public Shared SPFDateFormats As String() = {SPFShortDateFormat, SPFLongDateFormat}

    ''' <summary>
    ''' Defined termination date for an SPFDate object.
    ''' </summary>
    ''' <remarks>This static object is defined at load. Do not call it from a constructor used to initialize it.</remarks>
    Public Shared TerminationDate As SPFDate

    Private mobjServerDate As DateTime

    '''<summary>The server string of the termination date.</summary>
    Public Shared TerminationDateServerString As String = "9999/12/31-23:59:59:999"

    '''<summary>String date format for the server.</summary>
    Public Shared ServerDateFormat As DateTimeFormatInfo = New DateTimeFormatInfo()
    ''' <summary>
    ''' Shared field initializers run before this body, so the format strings and SPFDateFormats
    ''' already exist here. TerminationDate is built last because CreateServer parses with
    ''' ServerDateFormat. Until this line TerminationDate is Nothing, so CreateServer("") would
    ''' return Nothing.
    ''' </summary>
    Shared Sub New()
        ServerDateFormat.DateSeparator = "/"
        ServerDateFormat.TimeSeparator = ":"
        ServerDateFormat.LongDatePattern = SPFShortDateFormat
        ServerDateFormat.FullDateTimePattern = SPFLongDateFormat
        TerminationDate = CreateServer(TerminationDateServerString)
    End Sub

    ''' <summary>
    ''' Private Constructor
    ''' </summary>
    ''' <param name="pobjDate">The default date value.</param>        
    ''' <remarks>Use the following functions to create SPFDate objects.
    ''' <list type="bullet">
    ''' <listheader>         
    ''' <term></term><description></description>
    ''' </listheader>
    ''' <item>
    ''' <term>CreateServer</term>
    ''' <description>Creates SPFDate instances from a Server String or DateTime instance.</description>
    ''' </item>
    ''' <item>
    ''' <term>CreateLocal</term>
    ''' <description>Creates SPFDate instances from local DateTime instance.</description>
    ''' </item>
    ''' </list></remarks>        
    Private Sub New(ByVal pobjDate As DateTime, ByVal pblnIsDateOnly As Boolean)
        mobjServerDate = pobjDate
        mblnIsDateOnly = pblnIsDateOnly
    End Sub
    ''' <summary>
    ''' Stays False unless the two-argument constructor sets it. CreateServer(DateTime) and the
    ''' string factories leave it False.
    ''' </summary>
    Private mblnIsDateOnly As Boolean = False
    Private Sub New(ByVal pobjDate As DateTime)
        mobjServerDate = pobjDate
    End Sub

    ''' <summary>
    ''' Initializes an SPFDate object from a DateTime object. The DateTime object must be in Universal Time and represents a Server Date Value.
    ''' </summary>
    ''' <param name="pobjServerDate">The Server date to initialize into to a SPFDate object</param>
    ''' <returns>The obtained SPFDate object</returns>
    ''' <remarks>If you intend to create an SPFDate from a UTC time, you must specify the Server Date Format.</remarks>
    Public Shared Function CreateServer(ByVal pobjServerDate As DateTime) As SPFDate
        Return New SPFDate(pobjServerDate)
    End Function

    Public Shared Function CreateServer(ByVal pobjServerDate As DateTime, ByVal pblnIsDateOnly As Boolean) As SPFDate
        Return New SPFDate(pobjServerDate, pblnIsDateOnly)
    End Function

    ''' <summary>
    ''' Initializes an SPFDate object from a string. The string must be in Universal Time and represents a Server Date Value.
    ''' Format should be according to SPFDateFormats
    ''' </summary>
    ''' <param name="pstrServerDate">The Server Date in a String format</param>
    ''' <returns>The obtained SPFDate object</returns>
    ''' <remarks>Use the following Formats.<list type="bullet">         
    ''' <listheader>
    ''' <description>Examples</description>
    ''' </listheader>
    ''' <item>
    ''' <description>Short Date w/ DatePart</description>
    ''' </item>
    ''' <item>
    ''' <description>Long Date w/ DatePart</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Shared Function CreateServer(ByVal pstrServerDate As String) As SPFDate
        Dim objServerDate As SPFDate = Nothing
        Dim dtmServerDate As DateTime


        ' The Like checks choose a parser by shape only, where each # is one digit. "2007/13/45"
        ' still reaches ParseExact and throws FormatException.
        If pstrServerDate Like "####/##/##-##:##:##:###" Or pstrServerDate Like "####/##/##-##:##:##" Then
            ' With DateTimeStyles.None the result has Kind Unspecified and is taken as server time
            ' with no conversion. Example: "2007/09/24-21:58:00:500" gives 21:58:00.500.
            dtmServerDate = DateTime.ParseExact(pstrServerDate, SPFDateFormats, ServerDateFormat, DateTimeStyles.None)
            objServerDate = New SPFDate(dtmServerDate)

        ElseIf pstrServerDate Like "####/##/##" Then
            dtmServerDate = DateTime.ParseExact(pstrServerDate, "yyyy/MM/dd", ServerDateFormat, DateTimeStyles.None)
            objServerDate = New SPFDate(dtmServerDate)

        ElseIf pstrServerDate Like "*/*/#### *:##:## ??" Then
            dtmServerDate = DateTime.Parse(pstrServerDate)
            objServerDate = New SPFDate(dtmServerDate)

        ElseIf pstrServerDate = "" Then

            objServerDate = TerminationDate

        Else
            Throw New FormatException(pstrServerDate + " is not in a valid date format")
        End If
        Return objServerDate
    End Function

    ''' <summary>
    ''' Creates an SPFDate object from a local DateTime object from the current timezone.
    ''' </summary>
    ''' <param name="pobjLocalDate">The date to convert from into SPFDate object</param>
    ''' <returns>The obtained SPFDate object</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateLocal(ByVal pobjLocalDate As DateTime) As SPFDate
       Return CreateLocal(pobjLocalDate, SPFTimeZoneInformation.CurrentTimeZone)
    End Function

    ''' <summary>
    ''' Creates an SPFDate object from a local DateTime object and Timzeone.
    ''' </summary>
    ''' <param name="pobjLocalDate">The date to convert from into SPFDate object</param>
    ''' <returns>The obtained SPFDate object</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateLocal(ByVal pobjLocalDate As DateTime, ByVal pobjLocalTimeZone As SPFTimeZoneInformation) As SPFDate
        ' A Nothing time zone falls back to the current one in every CreateLocal overload.
        If pobjLocalTimeZone Is Nothing Then pobjLocalTimeZone = SPFTimeZoneInformation.CurrentTimeZone
        Return New SPFDate(pobjLocalTimeZone.ToUniversalTime(pobjLocalDate))
    End Function
    Public Shared Function CreateLocal(ByVal pobjLocalDate As DateTime, pblnIsDateOnly As Boolean) As SPFDate
        Return CreateLocal(pobjLocalDate, pblnIsDateOnly, SPFTimeZoneInformation.CurrentTimeZone)
    End Function

    Public Shared Function CreateLocal(ByVal pobjLocalDate As DateTime, pblnIsDateOnly As Boolean, ByVal pobjLocalTimeZone As SPFTimeZoneInformation) As SPFDate
        If pobjLocalTimeZone Is Nothing Then pobjLocalTimeZone = SPFTimeZoneInformation.CurrentTimeZone
        Return New SPFDate(pobjLocalTimeZone.ToUniversalTime(pobjLocalDate), pblnIsDateOnly)
    End Function

    ''' <summary>
    ''' Creates an SPFDate object from a string and a timezone object.
    ''' </summary>
    ''' <param name="pstrLocalDate">The date to convert into SPFDate object</param>
    ''' <param name="pobjLocalTimeZone">The time zone the date represents</param>
    ''' <returns>The obained SPFDate object</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateLocal(ByVal pstrLocalDate As String, ByVal pobjLocalTimeZone As SPFTimeZoneInformation) As SPFDate
        Dim objLocalDate As SPFDate
        Dim datLocal As DateTime

        ' These are the same server-format strings as in CreateServer, but the parsed value is
        ' read as wall-clock time in pobjLocalTimeZone and shifted to UTC. A date-only
        ' "yyyy/MM/dd" string does not match here and goes through DateTime.Parse below.
        If pstrLocalDate Like "####/##/##-##:##:##:###" Or pstrLocalDate Like "####/##/##-##:##:##" Then
            datLocal = DateTime.ParseExact(pstrLocalDate, SPFDateFormats, ServerDateFormat, DateTimeStyles.None)
            If pobjLocalTimeZone Is Nothing Then pobjLocalTimeZone = SPFTimeZoneInformation.CurrentTimeZone
            Return New SPFDate(pobjLocalTimeZone.ToUniversalTime(datLocal))
        ElseIf pstrLocalDate = "" Then
            ' The empty sentinel is returned as is, without any zone conversion.
            Return TerminationDate
        Else
            ' Any other text is parsed with the current culture; text it cannot read throws
            ' FormatException.
            objLocalDate = CreateLocal(DateTime.Parse(pstrLocalDate), pobjLocalTimeZone)
            Return objLocalDate
        End If
    End Function

    ''' <summary>
    ''' Creates an SPFDate object from a local String in the current timezone.
    ''' </summary>
    ''' <param name="pstrLocalDate">The date to convert into SPFDate object</param>
    ''' <returns>The obained SPFDate object</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateLocal(ByVal pstrLocalDate As String) As SPFDate
        Return CreateLocal(pstrLocalDate, SPFTimeZoneInformation.CurrentTimeZone)
    End Function

    ''' <summary>
    ''' Returns the Server DateTime representation of this instance.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>The server DateTime represents the universal time.</remarks>
    Public ReadOnly Property ServerDate() As DateTime
        Get
            Return mobjServerDate
        End Get
    End Property

    ''' <summary>
    ''' Returns the LocalDate Representation of this instance.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>The local date returned represents the Universal time converted to the specified timezone</remarks>
    Public Function LocalDate(ByVal pobjTimeZoneInformation As SPFTimeZoneInformation) As DateTime
        If pobjTimeZoneInformation Is Nothing Then pobjTimeZoneInformation = SPFTimeZoneInformation.CurrentTimeZone
        Return pobjTimeZoneInformation.FromUniversalTime(mobjServerDate)
    End Function

    ''' <summary>
    ''' Returns the Current LocalDate Representation of this instance.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>The local date returned represents the Universal time converted to the current timezone</remarks>
    Public Function LocalDate() As DateTime
        Return LocalDate(SPFTimeZoneInformation.CurrentTimeZone)
    End Function

    ''' <summary>
    ''' Returns true if the SPFDate is equal to the default Termination Date(9999/12/31 23:59:59:999).
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Use this property to validate if the termination date is equal to the current object.</remarks>
    Public ReadOnly Property IsTermateDate() As Boolean
        Get
            ' This is an exact match down to the millisecond; a date one millisecond earlier is
            ' not the termination date.
            Return ServerDate.CompareTo(TerminationDate.ServerDate) = 0
        End Get
    End Property

    ''' <summary>
    ''' Returns the local date only display string with appropriate formatting.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>To Display a date only string use the format string 09/24/2007. Returns an empty string if the date is a special sentinal date.</remarks>
    Public Function ToDateOnlyDisplayString(ByVal pobjFormatInformation As DateTimeFormatInfo) As String
        ' The termination sentinel renders as an empty string, so an open-ended date shows blank.
        If ServerDate.Equals(TerminationDate.ServerDate) Then
            Return String.Empty
        Else
            If pobjFormatInformation Is Nothing Then pobjFormatInformation = DateTimeFormatInfo.CurrentInfo
            Return LocalDate().ToString(pobjFormatInformation.ShortDatePattern)
        End If
    End Function

    Public Function ToDateOnlyDisplayString() As String
        Return ToDateOnlyDisplayString(DateTimeFormatInfo.CurrentInfo)
    End Function

    ''' <summary>
    ''' Returns the local date display string with appropriate formatting.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>To Display a date time string use the format string <b>09/24/2007 09:58PM</b>. Returns an empty string if the date is a special sentinal date.</remarks>
    Public Function ToDateTimeDisplayString(ByVal pobjTimeZoneInformation As SPFTimeZoneInformation, ByVal pobjFormatInformation As DateTimeFormatInfo) As String
        Dim datLocalDate As DateTime

        If ServerDate.Equals(TerminationDate.ServerDate) Then
            Return String.Empty
        Else
            If pobjFormatInformation Is Nothing Then pobjFormatInformation = DateTimeFormatInfo.CurrentInfo
            datLocalDate = LocalDate(pobjTimeZoneInformation)
            ' Only the patterns come from pobjFormatInformation. ToString without a provider takes
            ' the "/" and ":" separators and the AM/PM text from the current culture. With en-US
            ' patterns this gives "9/24/2007 9:58:00 PM".
            Return datLocalDate.ToString(pobjFormatInformation.ShortDatePattern) + " " + datLocalDate.ToString(pobjFormatInformation.LongTimePattern)
        End If
    End Function

    Public Function ToDateTimeDisplayString() As String
        Return ToDateTimeDisplayString(SPFTimeZoneInformation.CurrentTimeZone, DateTimeFormatInfo.CurrentInfo)
    End Function

    Public Function ToServerString() As String
        ' ServerDateFormat keeps the separators "/" and ":" whatever the culture, and the text
        ' round-trips through CreateServer(String) to the millisecond. Example: 24 Sep 2007
        ' 21:58:00.5 becomes "2007/09/24-21:58:00:500".
        Return ServerDate.ToString(SPFLongDateFormat, ServerDateFormat)
    End Function

    Public Function ToServerDateOnlyString() As String
        ' This parses back through the "####/##/##" branch of CreateServer, with the time at
        ' midnight.
        Return ServerDate.ToString(SPFShortDateOnlyFormat, ServerDateFormat)
    End Function

    Public Overrides Function ToString() As String
        ' String conversion yields the server string, not a display string.
        Return ToServerString()
    End Function

    Public Function ToServerDateTimeDisplayString(ByVal pobjFormatInformation As DateTimeFormatInfo) As String
        If pobjFormatInformation Is Nothing Then pobjFormatInformation = DateTimeFormatInfo.CurrentInfo

        Return ServerDate.ToString(pobjFormatInformation.ShortDatePattern) + " " + ServerDate.ToString(pobjFormatInformation.LongTimePattern)
    End Function

    Public Function ToServerDateTimeDisplayString() As String
        Return ToServerDateTimeDisplayString(DateTimeFormatInfo.CurrentInfo)
    End Function
    Public Function ToServerDateOnlyDisplayString(ByVal pobjFormatInformation As DateTimeFormatInfo) As String
        If pobjFormatInformation Is Nothing Then pobjFormatInformation = DateTimeFormatInfo.CurrentInfo

        Return ServerDate.ToString(pobjFormatInformation.ShortDatePattern)
    End Function

    Public Function ToServerDateOnlyDisplayString() As String
        Return ToServerDateOnlyDisplayString(DateTimeFormatInfo.CurrentInfo)
    End Function

    Public Function ToServerDateTimeDisplayStringForEmail(ByVal pobjFormatInformation As DateTimeFormatInfo) As String
        ' When both registry patterns are present, pobjFormatInformation is ignored. The "(GMT)"
        ' suffix follows the time with no space.
        Dim ShortDate As String = GetShortDate()
        Dim Timeformat As String = GetTimeFormat()
        ' Both registry values must be present; if either is missing, both patterns come from
        ' pobjFormatInformation, so date and time never mix sources. A value read as Nothing
        ' compares equal to "" here.
        If (ShortDate <> "" AndAlso Timeformat <> "") Then
            Return ServerDate.ToString(ShortDate) + " " + ServerDate.ToString(Timeformat) + "(GMT)"
        Else
            If pobjFormatInformation Is Nothing Then pobjFormatInformation = DateTimeFormatInfo.CurrentInfo

            Return ServerDate.ToString(pobjFormatInformation.ShortDatePattern) + " " + ServerDate.ToString(pobjFormatInformation.LongTimePattern) + "(GMT)"
        End If

    End Function
    Public Function ToServerDateTimeDisplayStringForEmail() As String
        Return ToServerDateTimeDisplayStringForEmail(DateTimeFormatInfo.CurrentInfo)
    End Function
    Public Function ToServerDateOnlyDisplayStringForEmail(ByVal pobjFormatInformation As DateTimeFormatInfo) As String
        Dim ShortDate As String = GetShortDate()
        If (ShortDate <> "") Then
            Return ServerDate.ToString(ShortDate)
        Else
            If pobjFormatInformation Is Nothing Then pobjFormatInformation = DateTimeFormatInfo.CurrentInfo

            Return ServerDate.ToString(pobjFormatInformation.ShortDatePattern)
        End If
    End Function

    Public Function ToServerDateOnlyDisplayStringForEmail() As String
        Return ToServerDateOnlyDisplayStringForEmail(DateTimeFormatInfo.CurrentInfo)
    End Function

    Public Function GetOffset() As String
        ' For a DateTime, "zz" gives the machine's time-zone offset in hours, such as "+05" or
        ' "-08". It ignores the value's Kind and any SPFTimeZoneInformation.
        Return mobjServerDate.ToString("zz")
    End Function
    ''' <summary>
    ''' The range runs from this exact instant to the last millisecond of the same second. Example:
    ''' 21:58:00.250 gives BETWEEN '2007/09/24-21:58:00:250' AND '2007/09/24-21:58:00:999'.
    ''' </summary>
    Public Function GetOffsetQueryToDateTimeString() As String
        Dim datToDatE As DateTime
        datToDatE = mobjServerDate

        Dim ursDatefrom As DateTime
        ursDatefrom = New DateTime(mobjServerDate.Year, mobjServerDate.Month, mobjServerDate.Day, mobjServerDate.Hour, mobjServerDate.Minute, mobjServerDate.Second, 999)
        Return GetOffsetQuerySQL(datToDatE, ursDatefrom)
    End Function
    Public Function GetOffsetQueryToDateOnlyString() As String
        Dim datToDatE As DateTime
        ' CDbl reads "+05" as 5 and "-08" as -8.
        datToDatE = mobjServerDate.AddHours(CDbl(GetOffset()))

        Dim ursDatefrom As DateTime
        ursDatefrom = New DateTime(datToDatE.Year, datToDatE.Month, datToDatE.Day, 0, 0, 0, 0)
        ursDatefrom = ursDatefrom.AddHours(-CDbl(GetOffset()))

        Dim ursDateTo As DateTime
        ' The upper bound is 23:59:59.999 of the day of datToDatE, then shifted back by the offset.
        ursDateTo = New DateTime(datToDatE.Year, datToDatE.Month, datToDatE.Day, 23, 59, 59, 999)
        ursDateTo = ursDateTo.AddHours(-CDbl(GetOffset()))

        Return GetOffsetQuerySQL(ursDatefrom, ursDateTo)

    End Function

    ''' <summary>
    ''' Only "BETWEEN 'start' AND 'end'" is returned; the caller supplies the column. SQL BETWEEN
    ''' includes both bounds, and a start later than the end matches no rows. ServerDateFormat keeps
    ''' the literal text independent of culture.
    ''' </summary>
    Private Function GetOffsetQuerySQL(ByVal pobjStartDate As DateTime, ByVal pobjEndDate As DateTime) As String
        Dim strSQL As String
        strSQL = "BETWEEN "
        strSQL += "'" + pobjStartDate.ToString(SPFLongDateFormat, ServerDateFormat) + "'"
        strSQL += " AND "
        strSQL += "'" + pobjEndDate.ToString(SPFLongDateFormat, ServerDateFormat) + "'"
        Return strSQL
    End Function
    Private Function GetShortDate() As String

        Try
            ' This reads the .DEFAULT profile under HKEY_USERS, not the current user. If the key
            ' is missing, OpenSubKey returns Nothing, GetValue then throws, and the catch returns
            ' "".
            Using u As RegistryKey = Registry.Users.OpenSubKey(".DEFAULT\Control Panel\International") ' Gets the key
                Return CStr(u.GetValue("sShortDate"))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Private Function GetTimeFormat() As String

        Try
            Using u As RegistryKey = Registry.Users.OpenSubKey(".DEFAULT\Control Panel\International") ' Gets the key
                Return CStr(u.GetValue("sTimeFormat"))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Finds a comparison operator embedded in a filter string such as "&gt;=2007/09/24".
    ''' </summary>
    Public Class QueryOperators
        Public Shared MoreOrEqualTo As String = ">="
        Public Shared LessOrEqualTo As String = "<="
        Public Shared MoreThan As String = ">"
        Public Shared LessThan As String = "<"
        Public Shared Between As String = "BETWEEN"

        Public Shared Function GetOperator(ByVal pstrDate As String) As String
            ' The two-character operators are checked before ">" and "<"; otherwise ">=" would be
            ' reported as ">". The search is case-sensitive, so "between" is not found, and a
            ' Nothing argument throws NullReferenceException.
            If pstrDate.IndexOf(QueryOperators.MoreOrEqualTo) <> -1 Then Return QueryOperators.MoreOrEqualTo
            If pstrDate.IndexOf(QueryOperators.LessOrEqualTo) <> -1 Then Return QueryOperators.LessOrEqualTo
            If pstrDate.IndexOf(QueryOperators.MoreThan) <> -1 Then Return QueryOperators.MoreThan
            If pstrDate.IndexOf(QueryOperators.LessThan) <> -1 Then Return QueryOperators.LessThan
            If pstrDate.IndexOf(QueryOperators.Between) <> -1 Then Return QueryOperators.Between
            Return ""
        End Function

        Public Shared Function RemoveOperator(ByVal pstrDate As String) As String
            Dim strOperator As String
            Dim strDate As String
            strDate = pstrDate
            strOperator = GetOperator(pstrDate)
            If strOperator <> "" Then
                ' Only the first occurrence is removed and surrounding spaces are kept: ">=
                ' 2007/09/24" becomes " 2007/09/24".
                strDate = strDate.Remove(strDate.IndexOf(strOperator), strOperator.Length)
            End If
            Return strDate
        End Function
    End Class

    Public Function Clone() As SPFDate
        Return CreateServer(ServerDate)
    End Function

    Private Function iCloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Nothing sorts before any date. Return Nothing in an Integer function yields 0, so a
        ' non-SPFDate compares as equal. Dates are compared by their server (UTC) values.
        If obj Is Nothing Then Return 1
        If Not TypeOf (obj) Is SPFDate Then Return Nothing
        Return ServerDate.CompareTo(DirectCast(obj, SPFDate).ServerDate)
    End Function
End Class
End Namespace
