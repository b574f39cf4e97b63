Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Reflection
Imports ZalsaLio.Data
Imports ZalsaLio.Data.Models
Imports ZalsaLio.Integration.Dynamics.Nav.Models
Imports Serilog

Partial Module NavIntegration
End Module
