Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Geodatabase helpers, built and logging like CGeometry. pApp is the host's application and may
''' be Nothing.
''' </summary>
Public Class CGDB
    Private m_CLogMessage As CLogMessage

    Public Sub New(ByVal strCallingFunction As String, _
                   ByVal logCategory As norbelorLogCategory, _
                   ByVal logPath As norbelorLogPath)
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub

    ''' <summary>Removes the shapefile strName in strFolder with its side files; a missing one is left alone.</summary>
    Public Sub DeleteShapefile(ByVal pApp As IApplication, ByVal strFolder As String, ByVal strName As String)
        m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteShapefile"
        If IO.File.Exists(IO.Path.Combine(strFolder, strName & ".shp")) Then DeleteFeatureClass(New ShapefileWorkspaceFactory(), strFolder, strName)
    End Sub

    ''' <summary>Removes the feature class strName from the personal geodatabase; a missing one is logged.</summary>
    Public Sub DeleteGDBFeatureClass(ByVal pApp As IApplication, ByVal strGDBPath As String, ByVal strName As String, ByVal strFDataset As String)
        m_CLogMessage.CallingFunction = "solbeZa.CGDB.DeleteGDBFeatureClass"
        DeleteFeatureClass(New AccessWorkspaceFactory(), strGDBPath, strName)
    End Sub

    Private Sub DeleteFeatureClass(ByVal pWorkspaceFactory As IWorkspaceFactory, ByVal strPath As String, ByVal strName As String)
        Try
            Dim pFeatureWorkspace As IFeatureWorkspace = pWorkspaceFactory.OpenFromFile(strPath, 0)
            DirectCast(pFeatureWorkspace.OpenFeatureClass(strName), IDataset).Delete()
            m_CLogMessage.LogMessageNew("Deleted " & strName & " in " & strPath)
        Catch exc As Exception
            m_CLogMessage.LogMessageNew("Error: " & exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Simplifies every feature's shape through CGeometry and stores it; features whose shape is or
    ''' becomes empty are deleted, and logged when blnLogEmpty is set.
    ''' </summary>
    Public Sub CleanShapes(ByVal pFeatureClass As IFeatureClass, ByVal blnLogEmpty As Boolean, ByVal blnForceSimplify As Boolean)
        Dim CGeo As New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
        Dim pFeatureCursor As IFeatureCursor = pFeatureClass.Update(Nothing, False)
        Dim pFeature As IFeature = pFeatureCursor.NextFeature
        Do Until pFeature Is Nothing
            Dim pShape As IGeometry = pFeature.ShapeCopy
            Dim blnCreatedEmpty As Boolean
            CGeo.SimplifyNorbelor(pShape, blnForceSimplify, False, blnCreatedEmpty, blnLogEmpty)
            If blnCreatedEmpty Or pShape.IsEmpty Then
                If blnLogEmpty Then
                    m_CLogMessage.CallingFunction = "solbeZa.CGDB.CleanShapes"
                    m_CLogMessage.LogMessageNew("Deleting empty shape of " & pFeatureClass.AliasName & ", OID: " & pFeature.OID)
                End If
                pFeature.Delete()
            Else
                pFeature.Shape = pShape
                pFeature.Store()
            End If
            pFeature = pFeatureCursor.NextFeature
        Loop
    End Sub
End Class
