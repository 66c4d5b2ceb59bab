' Reads three custom sections of the application configuration file into objects the service can
' use. Two of the sections become a NamedListenerDictionary of NamedListener entries keyed by
' their "key" attribute, and the third becomes a Collection of MonitoredPrinter device names. Each
' static getter passes its section name to ConfigurationSettings.GetConfig, which runs the Create
' method of the handler registered for that section and hands back what Create built.
' NamedListener keeps the configured type name as text and creates an object of that type only
' when Instance is first read. Trace output is written only when the matching
' PrinterMonitoringService.ApplicationTracing switch is enabled.
Imports System.Configuration
Imports System.Xml
Imports PrinterQueueWatch
Imports System.Collections.Generic
Imports System.ServiceProcess

Namespace CustomConfigurationSectionReaders
    ''' <summary>
    ''' Handler for the printerEventListeners section; every entry it builds is tagged
    ''' ListenerTypes.PrinterEventListener.
    ''' </summary>
    Public NotInheritable Class PrinterEventListenersSectionReader
        Implements System.Configuration.IConfigurationSectionHandler

        Const SECTION_NAME As String = "printerEventListeners"
        Const ELEMENT_NAME As String = "printerEventListener"

        ''' <summary>
        ''' Runs once, before the class is first used, and reads the section through GetConfig so
        ''' that the section is parsed then; the value returned here is discarded.
        ''' </summary>
        Shared Sub New()
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                Trace.WriteLine("Configuration reader for ", SECTION_NAME)
            End If
            ConfigurationSettings.GetConfig(SECTION_NAME)
        End Sub
        ''' <summary>
        ''' Returns the object that Create built for this section, converted to
        ''' NamedListenerDictionary through a late-bound conversion from Object.
        ''' </summary>
        Public Shared Function GetPrinterEventListenersNamedListenerDictionary() As NamedListenerDictionary
            Return ConfigurationSettings.GetConfig(SECTION_NAME)
        End Function
        Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As System.Xml.XmlNode) As Object Implements System.Configuration.IConfigurationSectionHandler.Create
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                Trace.WriteLine("Create ", Me.GetType.ToString)
            End If
            Dim returnDictionary As New NamedListenerDictionary
            ' A section with no children yields an empty dictionary rather than Nothing.
            If section.HasChildNodes Then
                ' Indent and Unindent are guarded by the same switch, so on a normal pass through
                ' the loop the trace indent level ends where it began.
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.Indent()
                End If
                Dim xNode As XmlNode
                Dim newListener As NamedListener
                ' ChildNodes includes comment and text nodes as well as elements; their names,
                ' such as "#comment", fall to Case Else and are only traced as warnings.
                For Each xNode In section.ChildNodes
                    Select Case xNode.Name
                        Case ELEMENT_NAME
                            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                                Trace.WriteLine(xNode.InnerText, Me.GetType.ToString)
                            End If
                            ' All three attributes are required: if one is absent, Attributes
                            ' returns Nothing and reading .Value throws, which stops the whole
                            ' section from loading.
                            newListener = New NamedListener(xNode.Attributes("key").Value, ListenerTypes.PrinterEventListener, xNode.Attributes("classType").Value, xNode.Attributes("commandLine").Value)
                            ' Dictionary.Add throws on a repeated key, so two entries with the
                            ' same key attribute make Create fail instead of the later entry
                            ' replacing the earlier one.
                            returnDictionary.Add(newListener.Key, newListener)
                        Case Else
                            If PrinterMonitoringService.ApplicationTracing.TraceWarning Then
                                Trace.WriteLine("Unexpected node : " & xNode.Name, Me.GetType.ToString)
                            End If
                    End Select
                Next 'node
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.Unindent()
                End If
            End If 'if child nodes
            Return returnDictionary
        End Function 'create
        ''' <summary>
        ''' The private constructor stops other code from creating the handler with New.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Same parsing as the printer listener reader, but for the printJobEventListeners section and
    ''' printJobEventListener elements.
    ''' </summary>
    Public NotInheritable Class PrintJobEventListenersSectionReader
        Implements System.Configuration.IConfigurationSectionHandler

        Const SECTION_NAME As String = "printJobEventListeners"
        Const ELEMENT_NAME As String = "printJobEventListener"

        Shared Sub New()
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                Trace.WriteLine("Configuration reader for ", SECTION_NAME)
            End If
            ConfigurationSettings.GetConfig(SECTION_NAME)
        End Sub
        Public Shared Function GetPrintJobNamedListenerDictionary() As NamedListenerDictionary
            Return ConfigurationSettings.GetConfig(SECTION_NAME)
        End Function
        Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As System.Xml.XmlNode) As Object Implements System.Configuration.IConfigurationSectionHandler.Create
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                Trace.WriteLine("Create ", Me.GetType.ToString)
            End If
            Dim returnDictionary As New NamedListenerDictionary
            If section.HasChildNodes Then
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.Indent()
                End If
                Dim xNode As XmlNode
                Dim newListener As NamedListener

                For Each xNode In section.ChildNodes
                    Select Case xNode.Name
                        Case ELEMENT_NAME
                            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                                Trace.WriteLine(xNode.InnerText, Me.GetType.ToString)
                            End If
                            ' Only the listener type tag differs from the printer reader, so a
                            ' consumer can tell the two kinds apart inside the same dictionary
                            ' type.
                            newListener = New NamedListener(xNode.Attributes("key").Value, ListenerTypes.PrintJobEventListener, xNode.Attributes("classType").Value, xNode.Attributes("commandLine").Value)
                            returnDictionary.Add(newListener.Key, newListener)
                        Case Else
                            If PrinterMonitoringService.ApplicationTracing.TraceWarning Then
                                Trace.WriteLine("Unexpected node : " & xNode.Name, Me.GetType.ToString)
                            End If
                    End Select
                Next 'node
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.Unindent()
                End If
            End If 'if child nodes
            Return returnDictionary
        End Function 'create
        Private Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' One configured listener: a key, a kind, a type name held as text, and a command line that is
    ''' passed to the created object.
    ''' </summary>
    Public Class NamedListener
        Private _Key As String
        Private _ListenerType As ListenerTypes
        Private _ImplementingClassType As String
        Private _CommandLine As String

        Private _Instance As Object
        Public ReadOnly Property Key() As String
            Get
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.WriteLine("Key property get", Me.GetType.ToString)
                End If
                Return _Key
            End Get
        End Property
        Public ReadOnly Property ListenerType() As ListenerTypes
            Get
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.WriteLine("ListenerType property get", Me.GetType.ToString)
                End If
                Return _ListenerType
            End Get
        End Property
        Public ReadOnly Property ImplementingClassType() As System.Type

            Get
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.WriteLine("ImplementingClassType property get", Me.GetType.ToString)
                End If
                ' The type name is looked up again on every read. Passing True for throwOnError
                ' means an unknown name throws instead of returning Nothing. The second True makes
                ' the lookup ignore case.
                Return System.Type.GetType(_ImplementingClassType, True, True)
            End Get
        End Property
        Public ReadOnly Property CommandLine() As String

            Get
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.WriteLine("Commandline property get", Me.GetType.ToString)
                End If
                Return _CommandLine
            End Get
        End Property
        Public ReadOnly Property Instance() As Object
            Get
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.WriteLine("Instance property get", Me.GetType.ToString)
                End If
                ' The object is created lazily on the first read and cached. If creation fails,
                ' the field stays Nothing, so the next read tries again.
                If _Instance Is Nothing Then
                    ' Any failure is traced and swallowed, so a caller gets Nothing back rather
                    ' than an exception. If the type loads but the CommandLine assignment fails,
                    ' the created object stays cached and no later read tries again.
                    Try
                        ' Activator.CreateInstance needs the type to have a public parameterless
                        ' constructor.
                        _Instance = Activator.CreateInstance(ImplementingClassType)
                        ' This is a late-bound call on Object. The created type must expose a
                        ' settable CommandLine member; otherwise a missing-member exception is
                        ' thrown here and caught below.
                        _Instance.CommandLine = _CommandLine
                    Catch ex As Exception
                        If PrinterMonitoringService.ApplicationTracing.TraceError Then
                            Trace.WriteLine(ex.ToString, Me.GetType.ToString)
                        End If
                    End Try
                End If
                Return _Instance
            End Get
        End Property
        ''' <summary>
        ''' Stores the values exactly as read from the attributes. The type name is not checked
        ''' until ImplementingClassType or Instance is read.
        ''' </summary>
        Public Sub New(ByVal Key As String, ByVal ListenerType As ListenerTypes, ByVal ClassTypeName As String, ByVal CommandLine As String)
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                Trace.WriteLine("Constructor (" & Key & "," & ListenerType.ToString & "," & ClassTypeName & "," & CommandLine & ")", Me.GetType.ToString)
            End If
            _Key = Key
            _ListenerType = ListenerType
            _ImplementingClassType = ClassTypeName
            _CommandLine = CommandLine
        End Sub
    End Class
    ''' <summary>
    ''' A named subclass of Dictionary, so the value returned by GetConfig can be converted back to
    ''' a specific type. Keys use the default string comparer, which is case-sensitive.
    ''' </summary>
    Public Class NamedListenerDictionary
        Inherits Dictionary(Of String, NamedListener)
    End Class
    ''' <summary>
    ''' Handler for the monitoredPrinters section; it turns each monitoredPrinter element into a
    ''' MonitoredPrinter.
    ''' </summary>
    Public NotInheritable Class MonitoredPrintersSectionReader
        Implements System.Configuration.IConfigurationSectionHandler

        Const SECTION_NAME As String = "monitoredPrinters"
        Const ELEMENT_NAME As String = "monitoredPrinter"

        Shared Sub New()
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                Trace.WriteLine("Configuration reader for ", SECTION_NAME)
            End If
            ConfigurationSettings.GetConfig(SECTION_NAME)
        End Sub
        ''' <summary>
        ''' The result is a Visual Basic Collection, whose items are indexed from 1 and hold Object,
        ''' so callers convert each item back to MonitoredPrinter.
        ''' </summary>
        Public Shared Function GetMonitoredPrintersCollection() As Collection
            Return ConfigurationSettings.GetConfig(SECTION_NAME)
        End Function
        Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As System.Xml.XmlNode) As Object Implements System.Configuration.IConfigurationSectionHandler.Create
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                Trace.WriteLine("Create ", Me.GetType.ToString)
            End If
            Dim returnCollection As New Collection
            If section.HasChildNodes Then
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.Indent()
                End If
                Dim xNode As XmlNode
                For Each xNode In section.ChildNodes
                    Select Case xNode.Name
                        Case ELEMENT_NAME
                            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                                Trace.WriteLine(xNode.Attributes("DeviceName").Value, Me.GetType.ToString)
                            End If
                            ' Items are added without a key, so listing a device twice gives two
                            ' entries. A missing DeviceName attribute throws here, or on the trace
                            ' line above it when tracing is on.
                            returnCollection.Add(New MonitoredPrinter(xNode.Attributes("DeviceName").Value))
                        Case Else
                            If PrinterMonitoringService.ApplicationTracing.TraceWarning Then
                                Trace.WriteLine("Unexpected node : " & xNode.Name, Me.GetType.ToString)
                            End If
                    End Select
                Next 'node
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Trace.Unindent()
                End If
            End If 'if child nodes
            Return returnCollection
        End Function 'create
        Private Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Holds only the printer name taken from the DeviceName attribute, and the name cannot change
    ''' after construction.
    ''' </summary>
    Public Class MonitoredPrinter
        Private _DeviceName As String
        Public ReadOnly Property DeviceName() As String
            Get
                Return _DeviceName
            End Get
        End Property
        Public Sub New(ByVal DeviceName As String)
            _DeviceName = DeviceName
        End Sub
    End Class
End Namespace
