' Wraps a site's SPRegionalSettings and turns its numeric codes into readable text for the
' regional settings report. The constructor captures the settings object once. Each public
' property reads one field and passes it through a private converter that maps codes to calendar
' names, weekday lists, day names, week rules or clock hours. An unrecognised code yields an empty
' string, or a fixed default for locale and hour. Two converters log exceptions and the rest
' ignore them.
Imports Reporting
Imports System.Globalization
Imports Microsoft.SharePoint
Namespace Global.ReportWrapperClasses
Class RegionalSettins
    ''' <summary>
    ''' Stays Nothing when the constructor gets a null site. Most getters then throw
    ''' NullReferenceException. The exceptions are FirstDayOfWeek and FirstWeekOfYear, which
    ''' dereference inside a Try and return an empty string.
    ''' </summary>
    Private _regionalSettings As SPRegionalSettings = Nothing

    Public Sub New(ByVal web As SPWeb)
        If Not web Is Nothing Then
            _regionalSettings = web.RegionalSettings
        End If
    End Sub

    Public ReadOnly Property Locale() As String
        Get
            Return GetLocaleName(_regionalSettings.LocaleId)
        End Get
    End Property

    Public ReadOnly Property CalendarType() As String
        Get
            Return GetCalenderType(_regionalSettings.CalendarType)
        End Get
    End Property

    Public ReadOnly Property AlternateCalendarType() As String
        Get
            Return GetCalenderType(_regionalSettings.AlternateCalendarType)
        End Get
    End Property

    Public ReadOnly Property WeeklyWorkDays() As String
        Get
            Return GetWorkDays(_regionalSettings.WorkDays)
        End Get
    End Property

    Public ReadOnly Property TimeZone() As String
        Get
            Return _regionalSettings.TimeZone.Description
        End Get
    End Property

    Public ReadOnly Property TimeFormat() As String
        Get
            Return IIf(_regionalSettings.Time24, "24 hour", "12 hour")
        End Get
    End Property

    Public ReadOnly Property FirstDayOfWeek() As String
        Get
            Return GetFirstDayOfWeek()
        End Get
    End Property

    Public ReadOnly Property FirstWeekOfYear() As String
        Get
            Return GetFirstWeekOfYear()
        End Get
    End Property

    ''' <summary>
    ''' Declared as Object although GetDayHour produces a String; the value goes straight into a
    ''' DataRow column.
    ''' </summary>
    Public ReadOnly Property WorkDayStartHour() As Object
        Get
            Return GetDayHour(_regionalSettings.WorkDayStartHour)
        End Get
    End Property

    Public ReadOnly Property WorkDayEndHour() As Object
        Get
            Return GetDayHour(_regionalSettings.WorkDayEndHour)
        End Get
    End Property

    ''' <summary>
    ''' Maps the calendar type code to a name. A code with no Case, for example 2 or 4, falls
    ''' through and returns an empty string, so the report shows a blank rather than an error.
    ''' </summary>
    Private Function GetCalenderType(ByVal calIntVal As Int16) As String
        Dim calendarType As String = ""
        Try

            Select Case calIntVal
                Case 0
                    calendarType = "None"
                Case 1
                    calendarType = "Gregorian"
                Case 3
                    calendarType = "Japanese Emperor Era"
                Case 5
                    calendarType = "Korean Tangun Era"
                Case 6
                    calendarType = "Hijri"
                Case 7
                    calendarType = "Buddhist"
                Case 8
                    calendarType = "Hebrew Lunar"
                Case 9
                    calendarType = "Gregorian Middle East French Calendar"
                Case 10
                    calendarType = "Gregorian Arabic Calendar"
                Case 11
                    calendarType = "Gregorian Transliterated English Calendar"
                Case 12
                    calendarType = "Gregorian Transliterated French Calendar"
                Case 16
                    calendarType = "Saka Era"
            End Select

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("RegionalSettingsDataCollector", "GetCalenderType()", ex.Message)
        End Try

        Return calendarType
    End Function

    ''' <summary>
    ''' WorkDays is a seven-bit mask, and three masks get phrase labels: 127 sets all seven bits, 63
    ''' sets the six low bits, and 62 sets bits 1 to 5. Any other mask is spelled out day by day by
    ''' GetDaysFromNumbers.
    ''' </summary>
    Private Function GetWorkDays(ByVal days As Int16) As String
        Dim workDays As String = ""
        Try
            If days = 127 Then
                workDays = "All days"
            ElseIf days = 63 Then
                workDays = "Monday to Saturday"
            ElseIf days = 62 Then
                workDays = "Monday to Friday"
            Else
                workDays = GetDaysFromNumbers(days)
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("RegionalSettingsDataCollector", "GetWorkDays()", ex.Message)
        End Try

        Return workDays

    End Function


    ''' <summary>
    ''' Writes the mask in binary, least significant bit first, and pads it to seven characters.
    ''' Positions 6 down to 0 are then read as Sun through Sat, so bit 6 (64) is Sunday and bit 0
    ''' (1) is Saturday. A mask of 0 gives an empty string. Bits above 6 lengthen the string but are
    ''' never read.
    ''' </summary>
    Private Function GetDaysFromNumbers(ByVal days As Int16)
        Dim workDays As String = ""
        Dim cvtDays As String = ""
        Dim days2BCreated As Int16 = 7

        Try
            ' Each pass appends the lowest bit and halves the value. For 65 the string grows from
            ' "1" to "10" and so on, ending as "1000001", so positions 6 and 0 are set and the
            ' result is "Sun, Sat".
            While days > 0
                If Not (String.IsNullOrEmpty(cvtDays)) Then
                    cvtDays = cvtDays & (days Mod 2)
                Else
                    cvtDays = (days Mod 2)
                End If
                days = days \ 2
            End While

            ' Padding makes sure indexes 0 to 6 exist. Without it, a small mask such as 6, written
            ' "011", would make the characters(6) read throw, and the silent catch would return an
            ' empty string.
            If cvtDays.Length < 7 Then
                days2BCreated = 7 - cvtDays.Length
                While days2BCreated > 0
                    cvtDays = cvtDays & "0"
                    days2BCreated = days2BCreated - 1
                End While
            End If

            Dim characters As Char() = cvtDays.ToCharArray
            workDays = ""
            ' Days are appended Sunday first. The first day found is added bare and each later one
            ' gets a ", " prefix.
            If characters(6) = "1" Then
                workDays = workDays & "Sun"
            End If

            If characters(5) = "1" Then
                workDays = IIf(String.IsNullOrEmpty(workDays), "Mon", workDays & ", " & "Mon")
            End If

            If characters(4) = "1" Then
                workDays = IIf(String.IsNullOrEmpty(workDays), "Tue", workDays & ", " & "Tue")
            End If

            If characters(3) = "1" Then
                workDays = IIf(String.IsNullOrEmpty(workDays), "Wed", workDays & ", " & "Wed")
            End If

            If characters(2) = "1" Then
                workDays = IIf(String.IsNullOrEmpty(workDays), "Thu", workDays & ", " & "Thu")
            End If

            If characters(1) = "1" Then
                workDays = IIf(String.IsNullOrEmpty(workDays), "Fri", workDays & ", " & "Fri")
            End If

            If characters(0) = "1" Then
                workDays = IIf(String.IsNullOrEmpty(workDays), "Sat", workDays & ", " & "Sat")
            End If
        Catch ex As Exception

        End Try

        Return workDays
    End Function

    ''' <summary>
    ''' FirstDayOfWeek counts from 0 for Sunday; a value outside 0 to 6 returns an empty string.
    ''' </summary>
    Private Function GetFirstDayOfWeek() As String
        Dim dayOfWeek As String = ""
        Try
            Select Case _regionalSettings.FirstDayOfWeek
                Case 0
                    dayOfWeek = "Sunday"
                Case 1
                    dayOfWeek = "Monday"
                Case 2
                    dayOfWeek = "Tuesday"
                Case 3
                    dayOfWeek = "Wednesday"
                Case 4
                    dayOfWeek = "Thursday"
                Case 5
                    dayOfWeek = "Friday"
                Case 6
                    dayOfWeek = "Saturday"
            End Select

        Catch ex As Exception

        End Try

        Return dayOfWeek

    End Function

    ''' <summary>
    ''' Only codes 0 to 2 are mapped; any other value returns an empty string.
    ''' </summary>
    Private Function GetFirstWeekOfYear() As String
        Dim year As String = ""

        Try
            Select Case _regionalSettings.FirstWeekOfYear
                Case 0
                    year = "Starts on Jan 1"
                Case 1
                    year = "First full week"
                Case 2
                    year = "First 4-day week"
            End Select

        Catch ex As Exception

        End Try

        Return year

    End Function

    ''' <summary>
    ''' Converts minutes after midnight to a whole-hour 12-hour label and drops the remaining
    ''' minutes. For example, 540 gives "9 AM" and 570 also gives "9 AM", while 1020 gives 17 and
    ''' then "5 PM".
    ''' </summary>
    Private Function GetDayHour(ByVal minutes As Int16) As String
        Dim hour As String = "12 AM"

        Try
            If minutes = 0 Then
                hour = "12 AM"
                Return hour
            ElseIf minutes = 720 Then
                hour = "12 PM"
                Return hour
            End If

            If minutes > 720 Then
                hour = minutes \ 60
                ' Subtraction binds tighter than &, so 12 is taken off before " PM" is appended;
                ' CDbl turns the string hour back into a number first.
                hour = CDbl(hour) - 12 & " PM"
            Else
                hour = minutes \ 60
                hour = hour & " AM"
            End If

        Catch ex As Exception

        End Try

        Return hour

    End Function

    ''' <summary>
    ''' 1033 is answered directly without walking the collection. Any other LCID is matched against
    ''' the site's Locales. If nothing matches, or the lookup throws, the initial "English (United
    ''' States)" value is returned.
    ''' </summary>
    Private Function GetLocaleName(ByVal localVal As UInteger) As String
        Dim local As String = "English (United States)"

        Try

            If localVal = 1033 Then
                local = "English (United States)"
            Else
                For Each loc As SPLocale In _regionalSettings.Locales
                    If localVal = loc.LCID Then
                        local = loc.DisplayName
                    End If
                Next
            End If


        Catch ex As Exception

        End Try

        Return local
    End Function

End Class
End Namespace
