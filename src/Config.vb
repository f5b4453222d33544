Imports System.Configuration

''' <summary>
''' The settings that btn_Generar_Click reads before the queries: the connection string and the
''' installation code, both from appSettings in the program's .config file.
''' </summary>
Public Module Config

    Public oradb As String = ""
    Public gnINSTALACION As Integer = 0

    Public Sub leer_config()
        oradb = ConfigurationManager.AppSettings("oradb")
        gnINSTALACION = CInt(ConfigurationManager.AppSettings("gnINSTALACION"))
    End Sub

End Module
