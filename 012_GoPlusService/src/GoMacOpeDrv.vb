''' <summary>
''' One row read from a machine driver's file (drivers 01, 05 and 06): the lot it names, and for
''' driver 01 the item code too. The imports collect these to build their update queries.
''' </summary>
Public Class GoMacOpeDrv01
    Public Property Ca As String
    Public Property YLotto As String

    Public Sub New(Ca As String, YLotto As String)
        Me.Ca = Ca
        Me.YLotto = YLotto
    End Sub
End Class

Public Class GoMacOpeDrv05
    Public Property YLotto As String

    Public Sub New(YLotto As String)
        Me.YLotto = YLotto
    End Sub
End Class

Public Class GoMacOpeDrv06
    Public Property YLotto As String

    Public Sub New(YLotto As String)
        Me.YLotto = YLotto
    End Sub
End Class
