' Asks the user for a shapefile path with a save dialog, writes the feature set there, and returns
' whether anything was saved.
Imports DotSpatial.Data
Imports System.Windows.Forms

Namespace dsUtils
    Public Class IO
        ' Save a Feature Set
        Public Shared Function saveFS(ByVal FS As FeatureSet)
            Dim od As New SaveFileDialog
            od.Filter = "Shapefiles (*.shp)|*.shp"
            If od.ShowDialog() = Windows.Forms.DialogResult.OK Then
                FS.SaveAs(od.FileName, True)
                Return True
            End If
            ' Cancelling or closing the dialog leaves the file unwritten.
            Return False
        End Function
    End Class
End Namespace
