Imports System.Data.SqlClient
Imports Xunit

Public Class ReportHandlerTests
    <Fact>
    Public Sub IsHoliday_FindsAWeekdayInTheHolidayTableAndNotTheDayAfter()
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If sql Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        ' a Monday of a year no other test uses
        Dim day = New Date(2100 + New Random().Next(0, 800), 1, 1)
        ' Starting on a Monday makes the next day a Tuesday, so both checks fall on weekdays and
        ' only the holiday table decides.
        Do While day.DayOfWeek <> DayOfWeek.Monday
            day = day.AddDays(1)
        Loop
        Using connection As New SqlConnection(sql)
            connection.Open()
            Dim insert As New SqlCommand("insert into holiday (str_holidayname, time_holidaydate) values ('h016', @day)", connection)
            insert.Parameters.Add("@day", SqlDbType.DateTime).Value = day
            insert.ExecuteNonQuery()
        End Using
        Dim handler As New ReportHandler(sql, False, Nothing)
        ' The stored day counts as a holiday and the next day does not, so the match is on that
        ' exact date.
        Assert.True(handler.isHoliday(day))
        Assert.False(handler.isHoliday(day.AddDays(1)))
    End Sub
End Class
