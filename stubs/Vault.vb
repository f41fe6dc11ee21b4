' Stand-in for the PDM vault, a server that is not rebuilt here: vault V is the folder V under the
' folder in the environment variable PDM_VAULTS. Login fails for an unknown vault or an empty user
' name; the password is not checked (a sign-in stand-in).

Namespace Pdm

    Public Class VaultClient
        Private _vaultPath As String

        Public Function Login(vaultName As String, userName As String, password As String) As Boolean
            Dim root = Environment.GetEnvironmentVariable("PDM_VAULTS")
            If String.IsNullOrEmpty(root) OrElse String.IsNullOrEmpty(userName) OrElse Not Directory.Exists(Path.Combine(root, vaultName)) Then Return False
            _vaultPath = Path.Combine(root, vaultName)
            Return True
        End Function

        ''' <summary>
        ''' Copies the vault's file of the same name over the local document, creating its folder.
        ''' False when the vault has no such file.
        ''' </summary>
        Public Function GetLatestVersion(localPath As String) As Boolean
            Dim source = Path.Combine(_vaultPath, Path.GetFileName(localPath))
            If Not File.Exists(source) Then Return False
            Directory.CreateDirectory(Path.GetDirectoryName(localPath))
            File.Copy(source, localPath, True)
            Return True
        End Function
    End Class

End Namespace
