''' <summary>
''' Typed DataSet for the settings file, written by hand: a table Settings with the string columns Key and Value.
''' </summary>
Partial Public Class dsSettings
    Inherits DataSet

    Partial Public Class SettingsDataTable
        Inherits TypedTableBase(Of SettingsRow)

        ''' <summary>
        ''' The column names here must match the strings that SettingsRow's Key and Value properties
        ''' index by.
        ''' </summary>
        Public Sub New()
            TableName = "Settings"
            Columns.Add("Key", GetType(String))
            Columns.Add("Value", GetType(String))
        End Sub

        Public Function NewSettingsRow() As SettingsRow
            Return CType(NewRow(), SettingsRow)
        End Function

        ''' <summary>
        ''' The DataTable builds its rows through this override, so every row is a SettingsRow;
        ''' without it the CType in NewSettingsRow would fail.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New SettingsRow(builder)
        End Function
    End Class

    Partial Public Class SettingsRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property Key() As String
            Get
                Return CType(Me("Key"), String)
            End Get
            Set(ByVal value As String)
                Me("Key") = value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return CType(Me("Value"), String)
            End Get
            Set(ByVal value As String)
                Me("Value") = value
            End Set
        End Property
    End Class
End Class
