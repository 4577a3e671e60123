' Keeps a named set of script commands, loaded from an XML file or string, and compiles them
' together with shared library text into an in-memory assembly. Load reads command and library
' elements and then always calls Compile. Compile fills the embedded template through
' GetCommandSource and creates a late-bound Factory instance. Execute dispatches by command name
' to that factory, passing the DeviceManager given at construction. _Compiled ties the factory to
' the current command set: Add and Clear reset it, so Execute returns INVALID until Compile
' succeeds again.
Imports System.IO
Imports System.Xml
Imports System.CodeDom.Compiler
Imports System.Reflection

Namespace Commands
    Public Class CommandManager
        Implements Collections.IEnumerable, IDisposable, Collections.ICollection

#Region "Public Interface"
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        Public ReadOnly Property FileName() As String
            Get
                Return _FileName
            End Get
        End Property

        <ComponentModel.Browsable(False)> _
        Default Public ReadOnly Property Command(ByVal Name As String) As Command
            Get
                ' Both indexers read the underlying list directly, one by command name and one by
                ' position.
                Return CType(_Commands(Name), Command)
            End Get
        End Property

        <ComponentModel.Browsable(False)> _
        Default Public ReadOnly Property Command(ByVal Index As Integer) As Command
            Get
                Return CType(_Commands(Index), Command)
            End Get
        End Property

        Public Sub New(ByRef DeviceManager As DeviceManager)
            _DeviceManager = DeviceManager
        End Sub

        ''' <summary>
        ''' Sets FileName only when loading returned 0. When GetXMLReader gives Nothing,
        ''' FILE_NOT_FOUND is returned and the current commands are left as they were.
        ''' </summary>
        Public Function Load(ByVal FileName As String, Optional ByVal Append As Boolean = False) As Integer
            Dim xmlrd As XmlTextReader = GetXMLReader(FileName)
            Dim ret As Integer
            If Not xmlrd Is Nothing Then
                ret = Load(xmlrd, Append)
                If ret = 0 Then _FileName = FileName
                xmlrd.Close()
            Else
                If Not xmlrd Is Nothing Then xmlrd.Close()
                Return DEV_ERROR.FILE_NOT_FOUND
            End If
            Return ret

        End Function

        ''' <summary>
        ''' Name should be a valid VB identifier, since GetCommandSource emits it both as a function
        ''' name and as a Case label, and Load turns spaces into underscores for this. If the list's
        ''' Add throws, Nothing is returned and _Compiled keeps its previous value.
        ''' </summary>
        Public Function Add(ByVal Name As String, ByVal Body As String, Optional ByVal Category As String = "", Optional ByVal Description As String = "") As Command
            Dim NewCommand As New Command(Me, Name, Body, Category, Description)
            Try
                _Commands.Add(Name, NewCommand)
                _Compiled = False
                Return NewCommand
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Also drops the library text and the compiled factory, so Execute returns INVALID until
        ''' commands are added and compiled again.
        ''' </summary>
        Public Sub Clear()
            _Commands.Clear()
            _Library = ""
            _Factory = Nothing
            _Compiled = False
        End Sub

        ''' <summary>
        ''' The factory is called late bound, and its result is narrowed to Byte before becoming a
        ''' CMD_ERROR.
        ''' </summary>
        Public Overloads Function Execute(ByVal Command As String, Optional ByRef Params() As String = Nothing) As CMD_ERROR
            If _Compiled Then
                Return CType(_Factory.Execute(Command, _DeviceManager, Params), Byte)
            Else
                Return CMD_ERROR.INVALID
            End If
        End Function

        ''' <summary>
        ''' Every assembly loaded in the AppDomain from a file is referenced, so command bodies can
        ''' use any type already loaded.
        ''' </summary>
        Public Function Compile() As CompilerErrorCollection
            Dim vbp As New VBCodeProvider
            Dim icc As ICodeCompiler = vbp.CreateCompiler()
            Dim vbcp As New CompilerParameters
            With vbcp
                .GenerateInMemory = True
                .OutputAssembly = Assembly.GetExecutingAssembly.Location.Replace(".dll", ".commands.dll")
                .MainClass = "Factory"
                .IncludeDebugInformation = True
                For Each a As Assembly In AppDomain.CurrentDomain.GetAssemblies
                    ' Dynamic assemblies have an empty Location and cannot be referenced by path,
                    ' so they are skipped.
                    If a.Location <> "" Then .ReferencedAssemblies.Add(a.Location)
                Next
            End With
            Dim cr As CompilerResults = icc.CompileAssemblyFromSource(vbcp, GetCommandSource)
            If cr.Errors.Count = 0 Then
                _Compiled = True
                ' CreateInstance returns Nothing if the generated source has no Commands.Factory
                ' type, which leaves _Compiled True with no factory.
                _Factory = cr.CompiledAssembly.CreateInstance("Commands.Factory")
            Else
                ' On failure the previous _Factory is kept, but Execute refuses to use it.
                _Compiled = False
            End If
            Return cr.Errors
        End Function

        Public ReadOnly Property Compiled() As Boolean
            Get
                Return _Compiled
            End Get
        End Property

#End Region

#Region "Private Implementation"
        ''' <summary>
        ''' Parses commands from an XML string instead of a file, and FileName is left unchanged.
        ''' </summary>
        Friend Function LoadXML(ByVal XML As String, Optional ByVal Append As Boolean = False) As Integer
            Dim xmlrd As XmlTextReader
            Dim stringrd As IO.StringReader

            Try
                stringrd = New IO.StringReader(XML)
                xmlrd = New Xml.XmlTextReader(stringrd)
            Catch ex As Exception
                Return DEV_ERROR.FILE_NOT_FOUND
            End Try

            Dim ret As Integer
            ret = Load(xmlrd, Append)
            xmlrd.Close()
            stringrd.Close()

            Return ret
        End Function

        ''' <summary>
        ''' Reads the root's name attribute into Name, then walks the root's children until its end
        ''' tag or the end of the file. Any exception jumps to Fail and returns MALFORMED_XML; one
        ''' example is a command without a name attribute, where Replace is called on Nothing.
        ''' Without Append, the existing commands and library are cleared first, even if the XML
        ''' then turns out to be malformed.
        ''' </summary>
        Private Function Load(ByVal xmlrd As XmlTextReader, Optional ByVal Append As Boolean = False) As Integer
            On Error GoTo Fail
            If Not Append Then Clear()

            With xmlrd
                .WhitespaceHandling = Xml.WhitespaceHandling.All
                .Normalization = False

                .MoveToContent()
                _Name = .GetAttribute("name")
                Dim Command, Category, Description As String
                Dim Consumed As Boolean
                .Read()
                ' A self-closing root leaves the reader at the end of the file.
                Do While (.LocalName.ToLower() <> "commandmanager") And Not .EOF
                    Select Case .LocalName.ToLower
                        Case "command"
                            ' Spaces become underscores so the name can be emitted as an
                            ' identifier; for example "open port" is stored as "open_port".
                            Command = .GetAttribute("name").Replace(" ", "_")
                            ' XmlReader.GetAttribute gives Nothing for a missing attribute, and
                            ' that becomes an empty category.
                            If Not .GetAttribute("category") Is Nothing Then
                                Category = .GetAttribute("category")
                            Else
                                Category = ""
                            End If
                            If Not .GetAttribute("description") Is Nothing Then
                                Description = .GetAttribute("description")
                            Else
                                Description = ""
                            End If
                            ' ReadElementContentAsString moves the reader past this element, and
                            ' the body is stored as its text content.
                            Add(Command, .ReadElementContentAsString, Category, Description)
                            Consumed = True
                        Case "library"
                            ' Library blocks accumulate across elements and across appended loads,
                            ' each followed by a blank line, and all are inserted at the
                            ' template's <Library> marker.
                            _Library &= .ReadElementContentAsString & vbCrLf & vbCrLf
                            Consumed = True
                        ' Nodes with no local name, such as whitespace text, are skipped. Any
                        ' other element name aborts with MALFORMED_XML, and commands read before
                        ' it stay added.
                        Case ""
                        Case Else
                            Return DEV_ERROR.MALFORMED_XML
                    End Select
                    ' ReadElementContentAsString has already moved the reader past the element it
                    ' read.
                    If Consumed Then Consumed = False Else .Read()
                Loop

            End With

            ' Runs after every parse that reaches the end, appends included, so all commands are
            ' recompiled together.
            Dim cre As CompilerErrorCollection = Compile()
            If cre.Count > 0 Then
                Dim debug As String = ""
                For Each err As CompilerError In cre
                    debug &= "Error N. " & err.ErrorNumber & " Message: " & err.ErrorText & " Line " & err.Line & vbCrLf
                Next
                ' Shows a modal message box on the calling thread before returning XML_COMMANDS_COMPILE_FAIL.
                MsgBox(debug, MsgBoxStyle.Exclamation, "Debug Compile Fail Warning")
            End If
            If cre.Count > 0 Then Return DEV_ERROR.XML_COMMANDS_COMPILE_FAIL
            Return 0
Fail:
            Return DEV_ERROR.MALFORMED_XML
        End Function

        Private Function GetCommandSource() As String
            ' The template comes from an embedded resource of the executing assembly, and its
            ' <Execute>, <Commands> and <Library> markers are replaced below.
            Dim Template As New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Raldemex.Interface.Device.FactoryTemplate.txt"))
            Dim src As String = Template.ReadToEnd()
            Template.Close()
            Dim executeSrc As String = ""
            Dim commandsSrc As String = ""

            ' For a command named Open_Port, executeSrc gets the lines Case "Open_Port" and Return
            ' Open_Port(_DeviceManager, _Params). commandsSrc gets a Public Shared Function
            ' Open_Port whose statements are the stored Body, so a Body must be statements
            ' returning an Integer, with _DeviceManager and _Params in scope.
            For Each cmd As Command In Me
                executeSrc &= vbTab & vbTab & vbTab & vbTab & vbTab & "Case """ & cmd.Name & """" & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "Return " & cmd.Name & "(_DeviceManager, _Params)" & vbCrLf
                commandsSrc &= vbTab & vbTab & "Public Shared Function " & cmd.Name & "(ByRef _DeviceManager As DeviceManager, ByRef _Params() As String) As Integer" & vbCrLf & _
                cmd.Body & vbCrLf & vbTab & vbTab & "End Function" & vbCrLf & vbCrLf
            Next

            src = src.Replace("<Execute>", executeSrc)
            src = src.Replace("<Commands>", commandsSrc)
            ' _Library is Nothing until Clear first runs; String.Replace with Nothing as the new
            ' value removes the marker.
            src = src.Replace("<Library>", _Library)

            Return src
        End Function

#Region "IEnumerable & IDisposable"
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Enumeration goes through Enumerator, and GetCommandSource relies on it through For
            ' Each over this manager.
            Return New Enumerator(Me)
        End Function
        Public Sub Dispose() Implements System.IDisposable.Dispose
        End Sub
#End Region

#Region "ICollection"
        ''' <summary>
        ''' Count, IsSynchronized and SyncRoot all report on the underlying command list.
        ''' </summary>
        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return _Commands.Count
            End Get
        End Property

        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

        End Sub

        Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return _Commands.IsSynchronized
            End Get
        End Property

        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return _Commands.SyncRoot
            End Get
        End Property
#End Region
#End Region

#Region "Dependency Properties & Events"
        Private _DeviceManager As DeviceManager
        Private _Name As String
        Private _FileName As String = ""
        Private _Commands As New List
        Private _Library As String
        ''' <summary>
        ''' True only while _Factory was built from the current command set; Add and Clear reset it.
        ''' </summary>
        Private _Compiled As Boolean
        ''' <summary>
        ''' Held as Object and called late bound, since its type exists only in the generated
        ''' assembly.
        ''' </summary>
        Private _Factory As Object
#End Region

    End Class

End Namespace
