' Represents one named script command whose Body is VB source compiled by its CommandManager.
' Running it goes back through that manager by name, so the result comes from the compiled factory
' and not from Body itself. It also serves as a Packets.IWritable, whose writes run the command
' with no parameters.
Namespace Commands
    Public Class Command
        Implements Packets.IWritable

#Region "Public Interface"
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Property Category() As String
            Get
                Return _Category
            End Get
            Set(ByVal Value As String)
                _Category = Value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal Value As String)
                _Description = Value
            End Set
        End Property

        Public ReadOnly Property Body() As String
            Get
                Return _Body
            End Get
        End Property

        Public Function Execute(ByRef Params() As String) As Integer
            ' Returns CMD_ERROR.INVALID, widened to Integer, whenever the manager's Compiled is
            ' False.
            Return _CommandManager.Execute(_Name, Params)
        End Function
#End Region

#Region "Private Implementation"
        ''' <summary>
        ''' Friend, so instances come from CommandManager.Add, which passes itself as the owning
        ''' manager.
        ''' </summary>
        Friend Sub New(ByRef CommandManager As CommandManager, ByVal Name As String, ByVal Body As String, _
                Optional ByVal Category As String = "", Optional ByVal Description As String = "")
            _CommandManager = CommandManager
            _Name = Name
            _Body = Body
            _Category = Category
            _Description = Description
        End Sub

        ''' <summary>
        ''' Runs the command without parameters and returns its Execute result.
        ''' </summary>
        Private Function IWrite() As Integer Implements Packets.IWritable.Write
            Return Execute(Nothing)
        End Function

        ''' <summary>
        ''' ParameterData is not passed on, so this overload behaves the same as the parameterless
        ''' Write.
        ''' </summary>
        Private Function IWriteData(ByVal ParameterData() As Byte) As Integer Implements Packets.IWritable.Write
            Return Execute(Nothing)
        End Function

#End Region

#Region "Dependency Properties & Events"
        Private _CommandManager As CommandManager
        Private _Name As String = ""
        Private _Category As String = ""
        Private _Description As String = ""
        Private _Body As String
#End Region

    End Class

End Namespace
