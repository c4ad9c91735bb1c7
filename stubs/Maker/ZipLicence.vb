' Stand-ins for three outside libraries: IXVINOR_ZIP (the maker's unzip tool, handed on to
' System.IO.Compression whatever the engine), LicenseLib (the maker's licence server: here it never
' grants a licence, so Options stays empty) and Shell32 (the Windows shell COM library).
Imports System.IO
Imports System.IO.Compression

Namespace IXVINOR_ZIP
    Public Class IXVINOR_ZIP
        Public Enum en_MoteurZIP
            DotNet
            Shell32
        End Enum

        Public Shared MoteurZIP As en_MoteurZIP = en_MoteurZIP.DotNet

        ''' <summary>Extracts every entry of pZipFile under pDestination; pOverwrite replaces existing files.</summary>
        Public Shared Sub UnZip(pZipFile As String, pDestination As String, Optional pOverwrite As Boolean = False)
            Dim dest As String = Path.GetFullPath(IXVINOR_ClassLib.Objets.LocalPath(pDestination)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Using z As ZipArchive = ZipFile.OpenRead(IXVINOR_ClassLib.Objets.LocalPath(pZipFile))
                For Each e As ZipArchiveEntry In z.Entries
                    Dim target As String = Path.GetFullPath(Path.Combine(dest, e.FullName.Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar)))
                    If Not target.StartsWith(dest) Then Throw New IOException("Entrée hors du dossier de destination : " & e.FullName)
                    If target.EndsWith(Path.DirectorySeparatorChar) Then
                        Directory.CreateDirectory(target)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        e.ExtractToFile(target, pOverwrite)
                    End If
                Next
            End Using
        End Sub
    End Class
End Namespace

Namespace LicenseLib
    Public Enum en_StorageType
        XMLFile
    End Enum

    Public Enum enLicenseStatut
        Valide
        Absente
        Refusee
    End Enum

    Public Module LicenseServer
        Public ReadOnly Options As String = ""
        Private Statut As enLicenseStatut = enLicenseStatut.Absente

        ''' <summary>The licence server stand-in grants no licence: "Absente" without a licence file beside the program, else "Refusee".</summary>
        Public Function CheckLicense(pStorage As en_StorageType) As enLicenseStatut
            Statut = If(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Licence.xml")), enLicenseStatut.Refusee, enLicenseStatut.Absente)
            Return Statut
        End Function

        Public Sub ShowFrmLicense()
            Dim msg As String = "Licence non valide (" & Statut.ToString() & ") : le serveur de licences n'accorde aucune licence. Contacter votre intégrateur."
            If IXVINOR_SBOClass.SBOTools.SBOapp IsNot Nothing Then
                IXVINOR_SBOClass.SBOTools.SBOapp.SetStatusBarMessage(msg, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Else
                StandIn.Client.Show("[licence] " & msg)
            End If
        End Sub
    End Module
End Namespace

Namespace Shell32
    Public Class Shell
    End Class
End Namespace
