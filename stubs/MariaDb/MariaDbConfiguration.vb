' Stand-in glue for MariaDB, which the files did not target (they were written for SQL Server
' Compact). MariaDB names its 3-byte UTF-8 "utf8mb3", which MySql.Data 6.9.5 does not know
' ("Character set 'utf8mb3' is not supported"), so this Entity Framework code configuration,
' named by codeConfigurationType in Web.config and App.config, adds that name as an alias of
' "utf8" in the driver's charset map before the first connection opens.
Imports System.Collections
Imports System.Data.Entity
Imports System.Reflection

Public Class MariaDbConfiguration
    Inherits DbConfiguration

    Public Sub New()
        Dim mapField = GetType(MySql.Data.MySqlClient.MySqlConnection).Assembly _
            .GetType("MySql.Data.MySqlClient.CharSetMap") _
            .GetField("mapping", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim map = DirectCast(mapField.GetValue(Nothing), IDictionary)
        If map IsNot Nothing AndAlso Not map.Contains("utf8mb3") Then map.Add("utf8mb3", map("utf8"))
    End Sub

End Class
