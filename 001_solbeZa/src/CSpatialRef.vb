Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

''' <summary>Spatial reference helpers, built and logging like CGeometry.</summary>
Public Class CSpatialRef
    Private m_CLogMessage As CLogMessage

    Public Sub New(ByVal strCallingFunction As String, _
                   ByVal logCategory As norbelorLogCategory, _
                   ByVal logPath As norbelorLogPath)
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub

    ''' <summary>A copy of the spatial reference through IClone; Nothing gives Nothing.</summary>
    Public Function CloneSpatialRef(ByVal pSpatialRef As ISpatialReference) As ISpatialReference
        If pSpatialRef Is Nothing Then Return Nothing
        Return DirectCast(DirectCast(pSpatialRef, IClone).Clone(), ISpatialReference)
    End Function

    ''' <summary>Projects the geometry into the spatial reference.</summary>
    Public Sub ProjectVector(ByVal pGeometry As IGeometry, ByVal pSpatialRef As ISpatialReference)
        On Error GoTo Err_Renamed
        pGeometry.Project(pSpatialRef)
        Exit Sub
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.CSpatialRef.ProjectVector"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
    End Sub
End Class
