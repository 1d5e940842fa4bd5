Namespace Global.Brinofen.BusinessObjects
    Partial Public Class MxEnums
        ''' <summary>How a POS sale was served (the Flag of a polled row).</summary>
        Public Enum PosServiceType
            [Default]
            EatIn
            DriveThru
            POSDeviceSales
        End Enum
    End Class
End Namespace
