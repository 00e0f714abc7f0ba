Imports ESRI.ArcGIS.Framework

Namespace My

  ''' <summary>
  ''' The ArcMap that loaded the add-in. Nothing where no host runs.
  ''' </summary>
  Friend Module ArcMap

    Public ReadOnly Property Application As IApplication
      Get
        Return ArcMapStandIn.ArcMapProgram.Application
      End Get
    End Property

  End Module

End Namespace
