''' <summary>
''' サーバ設定。プログラムと同じフォルダの ServerConfiguration.xml から、データベース名ごとの設定を読む。
''' </summary>
Public Class ServerConfiguration

    ''' <summary>
    ''' The file is read once, the first time the class is used. A missing or malformed file then
    ''' surfaces as TypeInitializationException when Instance is read.
    ''' </summary>
    Private Shared ReadOnly _instance As New ServerConfiguration

    Private ReadOnly _databases As Dictionary(Of String, XElement)

    Private Sub New()
        Dim document As XDocument = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "ServerConfiguration.xml"))
        ' Keys are the Name attributes. Two Database elements with the same Name make ToDictionary
        ' throw, and so does an element without Name, because its key is Nothing.
        _databases = document.Root.Elements("Database").ToDictionary(Function(database) database.@Name)
    End Sub

    ''' <summary>サーバ設定のインスタンス</summary>
    Public Shared ReadOnly Property Instance As ServerConfiguration
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>コマンドタイムアウト(秒)</summary>
    ''' <param name="name">データベース名</param>
    Public Function CommandTimeout(ByVal name As String) As Integer
        ' An unknown database name throws KeyNotFoundException here and in ConnectionString.
        Return CInt(_databases(name).@CommandTimeout)
    End Function

    ''' <summary>接続文字列</summary>
    ''' <param name="name">データベース名</param>
    Public Function ConnectionString(ByVal name As String) As String
        ' Gives Nothing when the Database element has no ConnectionString attribute.
        Return _databases(name).@ConnectionString
    End Function

End Class
