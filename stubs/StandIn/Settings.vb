' Stand-in ERP: its settings. The database and the user of the stand-in client point at this machine;
' the environment variables SDONE_DB and SDONE_USER override them.
Namespace StandIn
    Public Module Settings
        ''' <summary>Npgsql connection string of the stand-in company database (PostgreSQL standing in for SQL Server).</summary>
        Public ConnectionString As String = If(Environment.GetEnvironmentVariable("SDONE_DB"), "Host=localhost;Port=5432;Database=sdone;Username=sdone;Password=sdone")
        ''' <summary>The user logged on to the stand-in client (OUSR.USER_CODE).</summary>
        Public UserName As String = If(Environment.GetEnvironmentVariable("SDONE_USER"), "manager")
        ''' <summary>Attachment folder of the company (Company.AttachMentPath).</summary>
        Public AttachmentPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "sdone", "attachments")
    End Module
End Namespace
