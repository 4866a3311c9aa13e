''' <summary>
''' The user's settings, read at start from the Name=Value lines of Settings.ini next to the
''' program. There is no settings window: the user edits the file.
''' </summary>
Module Settings
    Public Username As String = ""
    Public Password As String = ""
    Public POP3Port As Integer = 110
    Public SMTPPort As Integer = 25
    Public AllowExternalClients As Boolean = False
    Public UseProxy As Boolean = False
    Public ProxyAddress As String = ""
    Public ProxyPort As Integer = 8080
    Public ProxyName As String = ""
    Public ProxyPass As String = ""

    Public Sub Load()
        Dim sFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings.ini")
        If Not IO.File.Exists(sFile) Then Exit Sub

        For Each sLine As String In IO.File.ReadAllLines(sFile)
            If sLine.IndexOf("=") < 1 Then Continue For
            Dim fiSetting As Reflection.FieldInfo = GetType(Settings).GetField(sLine.Substring(0, sLine.IndexOf("=")).Trim)
            If fiSetting Is Nothing Then
                cDebug.WriteLine("!! Unknown setting: " & sLine)
            Else
                fiSetting.SetValue(Nothing, Convert.ChangeType(sLine.Substring(sLine.IndexOf("=") + 1).Trim, fiSetting.FieldType))
            End If
        Next
    End Sub
End Module
