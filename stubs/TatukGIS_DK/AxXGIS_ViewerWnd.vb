' Stand-in for the TatukGIS Developer Kernel's viewer control (AxTatukGIS_DK.AxXGIS_ViewerWnd),
' which cannot be had here: a plain Windows Forms control that holds the open layers and draws
' no map.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports TatukGIS_DK

Namespace AxTatukGIS_DK
    Public Class AxXGIS_ViewerWnd
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Public Property OcxState As AxHost.State

        Public ReadOnly Property Items As New List(Of IXGIS_LayerVector)

        ''' <summary>Closes the open layers and opens the file as layer 0.</summary>
        Public Sub Open(ByVal path As String)
            Items.Clear()
            Add(New XGIS_Utils().GisCreateLayer("", path))
        End Sub

        ''' <summary>Opens the layer from its Path and adds it.</summary>
        Public Sub Add(ByVal layer As IXGIS_LayerVector)
            layer.Open()
            Items.Add(layer)
        End Sub

        Public Sub FullExtent()
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
