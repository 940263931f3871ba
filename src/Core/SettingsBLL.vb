Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Reads the settings row that carries the image paths and the FTP sign-in values.
    ''' </summary>
    Public Class SettingsBLL
        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Takes the first row of hospital_settings. Rows(0) throws if the table is empty.
            Dim row As DataRow = Db.Query("SELECT web_image_path, ftp_image_path, ftp_user_name, ftp_password FROM hospital_settings LIMIT 1").Rows(0)
            Return New HospitalSettingsDto With {.WebImagePath = row("web_image_path"), .FtpImagePath = row("ftp_image_path"),
                                                 .FtpUserName = row("ftp_user_name"), .FtpPassword = row("ftp_password")}
        End Function
    End Class
End Namespace
