Namespace Attribute

    ''' <summary>
    ''' クラスのバージョンを示す属性
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class ClassVersionAttribute
        Inherits System.Attribute

        ''' <summary>
        ''' クラスのバージョン
        ''' </summary>
        Public ReadOnly Property Version As String

        ''' <param name="version">クラスのバージョン</param>
        Public Sub New(ByVal version As String)
            ' The value is kept as given, with no check of its format and none for Nothing.
            ' AllowMultiple defaults to False, so a class carries at most one of these.
            Me.Version = version
        End Sub

    End Class

End Namespace
