Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.DAL

Namespace Cylaza.Mediware.CAS.Domain
    Public Class SettingsBLL
        ''' <summary>The hospital's settings row; empty settings when there is none.</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' LIMIT 1 has no ORDER BY, so if the table holds several rows, the query does not fix
            ' which one is read.
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT FTPIMAGEPATH, FTPUSERNAME, FTPPASSWORD, WEBIMAGEPATH FROM HOSPITAL_SETTINGS LIMIT 1")
            ' With no row, the caller gets a new DTO whose properties keep the type's own
            ' defaults.
            If dt.Rows.Count = 0 Then Return New HospitalSettingsDto
            ' Convert.ToString turns a DBNull column into an empty string instead of throwing.
            Return New HospitalSettingsDto With {.FtpImagePath = Convert.ToString(dt.Rows(0)("FTPIMAGEPATH")), .FtpUserName = Convert.ToString(dt.Rows(0)("FTPUSERNAME")),
                .FtpPassword = Convert.ToString(dt.Rows(0)("FTPPASSWORD")), .WebImagePath = Convert.ToString(dt.Rows(0)("WEBIMAGEPATH"))}
        End Function
    End Class
End Namespace
