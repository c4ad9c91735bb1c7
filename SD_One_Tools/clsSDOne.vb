' SD_One_Tools: what Main hands over to the library (company, ADO connection, client forms) and the log types.
Public Class clsSDOne
    Public Shared ADOcnSBO As ADODB.Connection
    Public Shared sbocomp As SAPbobsCOM.Company
    Public Shared SBOforms As SAPbouiCOM.Forms

    Public Enum SD1log_Type
        Information = 0
        Add_On_Fermeture = 1
    End Enum
End Class
