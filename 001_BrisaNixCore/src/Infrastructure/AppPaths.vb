' Resolves the per-user local application-data folder used for settings and data, creating it when
' it is read. The folder name can be replaced at runtime.
Imports System.IO

Namespace Infrastructure
''' <summary>AppDataの保管場所。アプリ側でフォルダ名を上書きできる。</summary>
Public Module AppPaths
    Public Const AppFolderName As String = "BrisaNix"
    Private _folderName As String = AppFolderName

    ''' <summary>保管フォルダ名を差し替える</summary>
    Public Sub UseFolderName(name As String)
        ' Only reads made after this call use the new name. The value is stored unchanged.
        _folderName = name
    End Sub

    Public ReadOnly Property SettingsDirectory As String
        Get
            ' Each read calls CreateDirectory, so the folder exists on return.
            Return EnsureDir(Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                _folderName))
        End Get
    End Property

    'データの既定場所は設定フォルダと同じ
    Public ReadOnly Property DefaultDataDirectory As String
        Get
            Return SettingsDirectory
        End Get
    End Property

    Public Function EnsureDir(dir As String) As String
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
End Namespace
