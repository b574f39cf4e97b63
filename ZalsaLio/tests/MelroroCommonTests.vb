Imports System.Globalization
Imports System.Threading
Imports Xunit
Imports ZalsaLio

Public Class MelroroCommonTests
    ''' <summary>The program's threads run in sv-SE (TorraNor_Load): decimal text from XML and files has a point, typed text a comma.</summary>
    <Fact>
    Public Sub ToSQLdec_ReadsADecimalPointAndTheSwedishCommaAlike()
        Dim before = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("sv-SE", False)
        Try
            Assert.Equal({"12.50", "12.50", "0"}, {MelroroCommon.toSQLdec("12.50"), MelroroCommon.toSQLdec("12,50"), MelroroCommon.toSQLdec("x")})
        Finally
            Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub
End Class
