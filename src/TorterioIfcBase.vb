' Pairs an IFC product with the Teigha database objects linked to it; each constructor chains
' through the parameterless one, so the object list starts empty.
Imports Xbim.Ifc2x3.Interfaces
Imports Teigha.DatabaseServices

Public Class TorterioIfcBase
    Public ReadOnly Property EntityLabel As Integer
        Get
            ' Yields -1 when no product is set.
            If IfcProduct IsNot Nothing Then
                Return IfcProduct.EntityLabel
            Else
                Return -1
            End If
        End Get
    End Property

#Region "Properties"
    Public Property IfcProduct As IIfcProduct

    Public Property AcadElements As System.Collections.Generic.List(Of Teigha.DatabaseServices.DBObject)


#End Region

#Region "Constructor"
    Public Sub New()
        AcadElements = New List(Of DBObject)
    End Sub

    Public Sub New(ByVal ifcProduct As IIfcProduct)
        Me.New()
        Me.IfcProduct = ifcProduct
    End Sub

    Public Sub New(ByVal ifcProduct As IIfcProduct, ByVal acadElements As List(Of DBObject))
        Me.New(ifcProduct)
        ' The caller's list replaces the empty one made by the chained constructor.
        Me.AcadElements = acadElements
    End Sub

#End Region
End Class
