' Holds a three-coordinate point as plain doubles; the parameterless constructor leaves all three
' at zero, and the other sets each one.
Imports DataCollector.Core
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Autodesk.Revit.DB
Public Class TorterioPoint

    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Sub New()
    End Sub

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.New()
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
End Class
