Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Xunit
Imports ZalsaLio.Core.Types.Encryption

' The program's modules hold one state (the config being run, its connections): its tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test here sets the program's module fields directly, and the assembly-wide serial run keeps
''' those fields from clashing between tests.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub ReadMelroroIniFile_ReadsTheConnectionStringAndGroupTheStartCommandWrote()
        ' As stubs/IniWriter writes it: both lines encrypted whole with ZalsaLioCoreTypes' IniFileEncryption.
        File.WriteAllText(PROGRAM_FOLDER & "melroro.ini", New IniFileEncryption().Encrypt("Data Source=127.0.0.1,14331;Initial Catalog=melroro;User ID=sa;Password=x" & Environment.NewLine & "3"), Encoding.Default)
        ' The ini is read from PROGRAM_FOLDER into the module fields: the first line goes to dsn
        ' and the second to int_group.
        ReadMelroroIniFile()
        Assert.Equal("Data Source=127.0.0.1,14331;Initial Catalog=melroro;User ID=sa;Password=x", dsn)
        Assert.Equal(3, int_group)
    End Sub

    <Fact>
    Public Sub ResetSyncStatusesInGroup_SetsOnlyThatGroupsWorkingConfigsIdle()
        Dim sql = Environment.GetEnvironmentVariable("MELRORO_TEST_SQL")
        If sql Is Nothing Then Throw New Exception("MELRORO_TEST_SQL is not set")
        ' Rows go to a random group and its neighbour group + 1. Only the first may change, which
        ' shows the reset is limited to the group it is given.
        Dim group = New Random().Next(100000, Integer.MaxValue)
        Using connection As New SqlConnection(sql)
            connection.Open()
            Dim run = Function(text As String) New SqlCommand(text, connection).ExecuteScalar()
            run($"insert into external_sync_config (int_group, int_activity) values ({group}, 1), ({group + 1}, 1)")
            ' The reset works through the connection passed in; rows of the group with
            ' int_activity 1 are expected to read 0 afterwards.
            ResetSyncStatusesInGroup(connection, group)
            Assert.Equal(0, CInt(run($"select int_activity from external_sync_config where int_group = {group}")))
            Assert.Equal(1, CInt(run($"select int_activity from external_sync_config where int_group = {group + 1}")))
        End Using
    End Sub
End Class
