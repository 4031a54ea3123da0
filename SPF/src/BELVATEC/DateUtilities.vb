' Converts date-time text, expected in UTC, into a client's local time and formats it. A
' constructor looks up the client time zone once through SPFTimeZoneInformation and may also keep
' a default format. Both ConvertDateTimeIntoClientTimeZone overloads use that zone, and the
' one-argument form also reuses the stored format. Blank input, or any exception raised while
' parsing, converting or formatting, gives back the input text unchanged.
Namespace SPF
Public Class DateUtilities

#Region " Member Variables "

    Private mobjClientTimeZoneInfo As SPFTimeZoneInformation = Nothing
    Private mstrDateTimeFormat As String = String.Empty
#End Region

#Region " Constructors "

    Public Sub New(ByVal pstrClientTimeZoneId As String, ByVal pstrDateTimeFormat As String)

        '-------------------------------------------------------
        ' DEFAULT CONSTRUCTOR
        '-------------------------------------------------------
        If String.IsNullOrWhiteSpace(pstrClientTimeZoneId) = False Then
            mobjClientTimeZoneInfo = SPFTimeZoneInformation.SpecificTimeZone(pstrClientTimeZoneId)
            ' The format is stored only when a time-zone id is given. A blank id leaves the zone
            ' Nothing and the format empty, even if a format was passed.
            mstrDateTimeFormat = pstrDateTimeFormat
        End If


    End Sub

    Public Sub New(ByVal pstrClientTimeZoneId As String)

        '-------------------------------------------------------
        ' NON DATE FORMAT CONSTRUCTOR
        '-------------------------------------------------------
        If String.IsNullOrWhiteSpace(pstrClientTimeZoneId) = False Then
            mobjClientTimeZoneInfo = SPFTimeZoneInformation.SpecificTimeZone(pstrClientTimeZoneId)
        End If

    End Sub

#End Region

#Region " Public Method "

    Public Function ConvertDateTimeIntoClientTimeZone(ByVal pstrInputDateTimeValue As String) As String

        ' After the one-argument constructor the stored format is still String.Empty, so that
        ' empty string is what gets passed on here.
        Return ConvertDateTimeIntoClientTimeZone(pstrInputDateTimeValue, mstrDateTimeFormat)

    End Function


    Public Function ConvertDateTimeIntoClientTimeZone(ByVal pstrDateTimeValue As String, ByVal pstrDateFormat As String) As String

        '-------------------------------------------------------
        ' CONVERT UTC 
        '-------------------------------------------------------
        Dim strResult As String = pstrDateTimeValue

        Try
            ' DATE TIME VALUE IS EXPECTED TO BE IN UTC TIME ZONE
            If String.IsNullOrWhiteSpace(pstrDateTimeValue) = False Then

                ' CONVERT THE DATE TIME VALUE TO THE LOCAL TIME FOR THE CLIENT
                strResult = SPFDate.CreateServer(pstrDateTimeValue).LocalDate(mobjClientTimeZoneInfo).ToString(pstrDateFormat)

            End If

        Catch ex As Exception
        End Try

        Return strResult

    End Function

#End Region

End Class
End Namespace
