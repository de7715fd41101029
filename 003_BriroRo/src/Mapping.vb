' Builds one shared AutoMapper configuration when the class is first used, and exposes a mapper
' that copies Balancer and Connector into their RTN types and copies GalroroStatus onto itself.
Imports AutoMapper


Public Class Mapping

    Private Shared MapConfig As New MapperConfiguration(Sub(cfg)
                                                            cfg.CreateMap(Of Balancer, RTNBalancer)()
                                                            cfg.CreateMap(Of Connector, RTNConnector)()
                                                            cfg.CreateMap(Of MasterSlaveInterface.GalroroStatus, MasterSlaveInterface.GalroroStatus)()
                                                        End Sub)
    Public Shared Mapper As IMapper = MapConfig.CreateMapper()

End Class
