''' <summary>
''' Values shared by the whole program. The connection string and the folder for received orders
''' come from the program's config (appSettings sConexion and sGuardado).
''' </summary>
Module modGlobales
    Public sConexion As String = System.Configuration.ConfigurationManager.AppSettings("sConexion")
    Public sGuardado As String = System.Configuration.ConfigurationManager.AppSettings("sGuardado")
    ' True until Form1_Load ends, so the Move and ResizeEnd handlers save nothing while it runs.
    Public Iniciando As Boolean = True
End Module
