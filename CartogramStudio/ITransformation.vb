' Contract for an interactive map transformation. Mouse events with map locations go in. A preview
' draw list, a readiness flag, source and destination triangulations, an area of interest and help
' text come out.
Imports  TalneTro.Spatial
Imports  TalneTro

Public Interface ITransformation
    ReadOnly Property AOI As DotSpatial.Data.Feature
    ReadOnly Property SourceTIN As topology.cTriangularNetwork
    ReadOnly Property DestinationTIN As topology.cTriangularNetwork
    ReadOnly Property DrawList As IEnumerable(Of frmCartogramStudio.cDrawObj)
    ReadOnly Property HelpText As String
    ReadOnly Property Ready As Boolean
    Property drawMap As DotSpatial.Controls.Map
    Sub HandleMouseDown(onMap As DotSpatial.Controls.Map, loc As geoPoint)
    Sub HandleMouseMove(onMap As DotSpatial.Controls.Map, loc As geoPoint)
    Sub HandleMouseUp(onMap As DotSpatial.Controls.Map, loc As geoPoint)
    Sub HandleMouseLeave()
End Interface
