Namespace SPF

    ''' <summary>
    ''' A client's time zone, used to turn server (UTC) dates into local ones and back. Windows
    ''' zone ids, which clients send, are also resolved on systems that only know IANA ids.
    ''' </summary>
    Public Class SPFTimeZoneInformation

        Private ReadOnly mobjTimeZone As TimeZoneInfo

        Private Sub New(ByVal pobjTimeZone As TimeZoneInfo)
            mobjTimeZone = pobjTimeZone
        End Sub

        Public Shared ReadOnly Property CurrentTimeZone As SPFTimeZoneInformation
            Get
                Return New SPFTimeZoneInformation(TimeZoneInfo.Local)
            End Get
        End Property

        Public Shared Function SpecificTimeZone(ByVal pstrTimeZoneId As String) As SPFTimeZoneInformation
            Return New SPFTimeZoneInformation(TimeZoneConverter.TZConvert.GetTimeZoneInfo(pstrTimeZoneId))
        End Function

        Public ReadOnly Property Id As String
            Get
                Return mobjTimeZone.Id
            End Get
        End Property

        Public Function ToUniversalTime(ByVal pobjLocalDate As DateTime) As DateTime
            If pobjLocalDate.Kind = DateTimeKind.Utc Then Return pobjLocalDate
            Return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(pobjLocalDate, DateTimeKind.Unspecified), mobjTimeZone)
        End Function

        Public Function FromUniversalTime(ByVal pobjUniversalDate As DateTime) As DateTime
            Return TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(pobjUniversalDate, DateTimeKind.Utc), mobjTimeZone)
        End Function

    End Class

End Namespace
