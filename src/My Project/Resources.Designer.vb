Namespace My.Resources

    ''' <summary>
    ''' The SQL reports of the export screens, from Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private ReadOnly _manager As New System.Resources.ResourceManager("MPXero.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property XeroCustomerSQL As String
            Get
                Return _manager.GetString("XeroCustomerSQL")
            End Get
        End Property

        Friend ReadOnly Property XeroItemsSQL As String
            Get
                Return _manager.GetString("XeroItemsSQL")
            End Get
        End Property

        Friend ReadOnly Property XeroItemSalesSQL As String
            Get
                Return _manager.GetString("XeroItemSalesSQL")
            End Get
        End Property

        Friend ReadOnly Property XeroPaymentsSQL As String
            Get
                Return _manager.GetString("XeroPaymentsSQL")
            End Get
        End Property

    End Module

End Namespace
