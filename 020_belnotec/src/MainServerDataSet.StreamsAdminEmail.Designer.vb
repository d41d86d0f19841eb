Option Strict Off
Option Explicit On

Partial Public Class MainServerDataSet
    Inherits Global.System.Data.DataSet
    
    Partial Public Class STREAMSDataTable
        Inherits AutoDataTable(Of STREAMSRow)
        
        Private columndeviceid As Global.System.Data.DataColumn
        
        Private columnstreamid As Global.System.Data.DataColumn
        
        Private columnmediatypeid As Global.System.Data.DataColumn
        
        Private columnresolutionid As Global.System.Data.DataColumn
        
        Private columnframerate As Global.System.Data.DataColumn
        
        Private columnprimaryframerate As Global.System.Data.DataColumn
        
        Private columnsecondaryframerate As Global.System.Data.DataColumn
        
        Private columncompression As Global.System.Data.DataColumn
        
        Private columnprofile As Global.System.Data.DataColumn
        
        Private columnbitrate As Global.System.Data.DataColumn
        
        Private columnmaxbitrate As Global.System.Data.DataColumn
        
        Private columnbitratepriority As Global.System.Data.DataColumn
        
        Private columnrotation As Global.System.Data.DataColumn
        
        Private columncustom As Global.System.Data.DataColumn
        
        Private columnvirtual As Global.System.Data.DataColumn
        
        Private columntoken As Global.System.Data.DataColumn
        
        Private columnbuffer As Global.System.Data.DataColumn
        
        Private columnnoaspect As Global.System.Data.DataColumn
        
        Private columnneuralid As Global.System.Data.DataColumn
        
        Private columnneuraldecodefps As Global.System.Data.DataColumn
        
        Private columnneuraldetectfps As Global.System.Data.DataColumn
        
        Private columnneurallevel As Global.System.Data.DataColumn
        
        Private columnneuraltracker As Global.System.Data.DataColumn
        
        Private columnneuralstore As Global.System.Data.DataColumn
        
        Private columnneuraltarget As Global.System.Data.DataColumn
        
        Private columnneuraldynamic As Global.System.Data.DataColumn
        
        Private columnneuralcolors As Global.System.Data.DataColumn
        
        Private columnneuralexternal As Global.System.Data.DataColumn
        
        Private columnneuraloptions As Global.System.Data.DataColumn
        
        Private columnneuralsimilarity As Global.System.Data.DataColumn
        
        Private columnneuraltype As Global.System.Data.DataColumn
        
        Private columnneuralfilter As Global.System.Data.DataColumn
        
        Private columnignoregpu As Global.System.Data.DataColumn
        
        Private columnsecondstream As Global.System.Data.DataColumn
        
        Private columnstreamindex As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public ReadOnly Property neuralsimilarityColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnneuralsimilarity
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public ReadOnly Property neuraltypeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnneuraltype
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public ReadOnly Property neuralfilterColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnneuralfilter
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public ReadOnly Property ignoregpuColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnignoregpu
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public ReadOnly Property secondstreamColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnsecondstream
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public ReadOnly Property streamindexColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnstreamindex
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As STREAMSRow
            Get
                Return CType(Me.Rows(index),STREAMSRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Event STREAMSRowChanging As STREAMSRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Event STREAMSRowChanged As STREAMSRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Event STREAMSRowDeleting As STREAMSRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Event STREAMSRowDeleted As STREAMSRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Overloads Sub AddSTREAMSRow(ByVal row As STREAMSRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Overloads Function AddSTREAMSRow( _
                    ByVal deviceid As Integer,  _
                    ByVal streamid As Integer,  _
                    ByVal mediatypeid As Integer,  _
                    ByVal resolutionid As Integer,  _
                    ByVal framerate As Integer,  _
                    ByVal primaryframerate As Integer,  _
                    ByVal secondaryframerate As Integer,  _
                    ByVal compression As Integer,  _
                    ByVal profile As String,  _
                    ByVal bitrate As Integer,  _
                    ByVal maxbitrate As Integer,  _
                    ByVal bitratepriority As Integer,  _
                    ByVal rotation As Integer,  _
                    ByVal custom As Short,  _
                    ByVal virtual As Short,  _
                    ByVal token As String,  _
                    ByVal buffer As Integer,  _
                    ByVal noaspect As Integer,  _
                    ByVal neuralid As Integer,  _
                    ByVal neuraldecodefps As Integer,  _
                    ByVal neuraldetectfps As Integer,  _
                    ByVal neurallevel As Integer,  _
                    ByVal neuraltracker As Integer,  _
                    ByVal neuralstore As Integer,  _
                    ByVal neuraltarget As Integer,  _
                    ByVal neuraldynamic As Integer,  _
                    ByVal neuralcolors As Integer,  _
                    ByVal neuralexternal As Integer,  _
                    ByVal neuraloptions As Integer,  _
                    ByVal neuralsimilarity As Integer,  _
                    ByVal neuraltype As Integer,  _
                    ByVal neuralfilter As Integer,  _
                    ByVal ignoregpu As Integer,  _
                    ByVal secondstream As Integer,  _
                    ByVal streamindex As Integer) As STREAMSRow
            Dim STREAMSRowCons As STREAMSRow = CType(Me.NewRow,STREAMSRow)
            Dim columnValuesArray() As Object = New Object() {deviceid, streamid, mediatypeid, resolutionid, framerate, primaryframerate, secondaryframerate, compression, profile, bitrate, maxbitrate, bitratepriority, rotation, custom, virtual, token, buffer, noaspect, neuralid, neuraldecodefps, neuraldetectfps, neurallevel, neuraltracker, neuralstore, neuraltarget, neuraldynamic, neuralcolors, neuralexternal, neuraloptions, neuralsimilarity, neuraltype, neuralfilter, ignoregpu, secondstream, streamindex}
            STREAMSRowCons.ItemArray = columnValuesArray
            Me.Rows.Add(STREAMSRowCons)
            Return STREAMSRowCons
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Function FindBydeviceidstreamid(ByVal deviceid As Integer, ByVal streamid As Integer) As STREAMSRow
            Return CType(Me.Rows.Find(New Object() {deviceid, streamid}),STREAMSRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As STREAMSDataTable = CType(MyBase.Clone,STREAMSDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New STREAMSDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Friend Sub InitVars()
            Me.columndeviceid = MyBase.Columns("deviceid")
            Me.columnstreamid = MyBase.Columns("streamid")
            Me.columnmediatypeid = MyBase.Columns("mediatypeid")
            Me.columnresolutionid = MyBase.Columns("resolutionid")
            Me.columnframerate = MyBase.Columns("framerate")
            Me.columnprimaryframerate = MyBase.Columns("primaryframerate")
            Me.columnsecondaryframerate = MyBase.Columns("secondaryframerate")
            Me.columncompression = MyBase.Columns("compression")
            Me.columnprofile = MyBase.Columns("profile")
            Me.columnbitrate = MyBase.Columns("bitrate")
            Me.columnmaxbitrate = MyBase.Columns("maxbitrate")
            Me.columnbitratepriority = MyBase.Columns("bitratepriority")
            Me.columnrotation = MyBase.Columns("rotation")
            Me.columncustom = MyBase.Columns("custom")
            Me.columnvirtual = MyBase.Columns("virtual")
            Me.columntoken = MyBase.Columns("token")
            Me.columnbuffer = MyBase.Columns("buffer")
            Me.columnnoaspect = MyBase.Columns("noaspect")
            Me.columnneuralid = MyBase.Columns("neuralid")
            Me.columnneuraldecodefps = MyBase.Columns("neuraldecodefps")
            Me.columnneuraldetectfps = MyBase.Columns("neuraldetectfps")
            Me.columnneurallevel = MyBase.Columns("neurallevel")
            Me.columnneuraltracker = MyBase.Columns("neuraltracker")
            Me.columnneuralstore = MyBase.Columns("neuralstore")
            Me.columnneuraltarget = MyBase.Columns("neuraltarget")
            Me.columnneuraldynamic = MyBase.Columns("neuraldynamic")
            Me.columnneuralcolors = MyBase.Columns("neuralcolors")
            Me.columnneuralexternal = MyBase.Columns("neuralexternal")
            Me.columnneuraloptions = MyBase.Columns("neuraloptions")
            Me.columnneuralsimilarity = MyBase.Columns("neuralsimilarity")
            Me.columnneuraltype = MyBase.Columns("neuraltype")
            Me.columnneuralfilter = MyBase.Columns("neuralfilter")
            Me.columnignoregpu = MyBase.Columns("ignoregpu")
            Me.columnsecondstream = MyBase.Columns("secondstream")
            Me.columnstreamindex = MyBase.Columns("streamindex")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Private Sub InitClass()
            Me.columndeviceid = New Global.System.Data.DataColumn("deviceid", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columndeviceid)
            Me.columnstreamid = New Global.System.Data.DataColumn("streamid", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnstreamid)
            Me.columnmediatypeid = New Global.System.Data.DataColumn("mediatypeid", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnmediatypeid)
            Me.columnresolutionid = New Global.System.Data.DataColumn("resolutionid", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnresolutionid)
            Me.columnframerate = New Global.System.Data.DataColumn("framerate", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnframerate)
            Me.columnprimaryframerate = New Global.System.Data.DataColumn("primaryframerate", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnprimaryframerate)
            Me.columnsecondaryframerate = New Global.System.Data.DataColumn("secondaryframerate", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnsecondaryframerate)
            Me.columncompression = New Global.System.Data.DataColumn("compression", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columncompression)
            Me.columnprofile = New Global.System.Data.DataColumn("profile", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnprofile)
            Me.columnbitrate = New Global.System.Data.DataColumn("bitrate", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnbitrate)
            Me.columnmaxbitrate = New Global.System.Data.DataColumn("maxbitrate", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnmaxbitrate)
            Me.columnbitratepriority = New Global.System.Data.DataColumn("bitratepriority", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnbitratepriority)
            Me.columnrotation = New Global.System.Data.DataColumn("rotation", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnrotation)
            Me.columncustom = New Global.System.Data.DataColumn("custom", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columncustom)
            Me.columnvirtual = New Global.System.Data.DataColumn("virtual", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnvirtual)
            Me.columntoken = New Global.System.Data.DataColumn("token", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columntoken)
            Me.columnbuffer = New Global.System.Data.DataColumn("buffer", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnbuffer)
            Me.columnnoaspect = New Global.System.Data.DataColumn("noaspect", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnnoaspect)
            Me.columnneuralid = New Global.System.Data.DataColumn("neuralid", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuralid)
            Me.columnneuraldecodefps = New Global.System.Data.DataColumn("neuraldecodefps", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuraldecodefps)
            Me.columnneuraldetectfps = New Global.System.Data.DataColumn("neuraldetectfps", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuraldetectfps)
            Me.columnneurallevel = New Global.System.Data.DataColumn("neurallevel", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneurallevel)
            Me.columnneuraltracker = New Global.System.Data.DataColumn("neuraltracker", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuraltracker)
            Me.columnneuralstore = New Global.System.Data.DataColumn("neuralstore", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuralstore)
            Me.columnneuraltarget = New Global.System.Data.DataColumn("neuraltarget", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuraltarget)
            Me.columnneuraldynamic = New Global.System.Data.DataColumn("neuraldynamic", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuraldynamic)
            Me.columnneuralcolors = New Global.System.Data.DataColumn("neuralcolors", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuralcolors)
            Me.columnneuralexternal = New Global.System.Data.DataColumn("neuralexternal", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuralexternal)
            Me.columnneuraloptions = New Global.System.Data.DataColumn("neuraloptions", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuraloptions)
            Me.columnneuralsimilarity = New Global.System.Data.DataColumn("neuralsimilarity", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuralsimilarity)
            Me.columnneuraltype = New Global.System.Data.DataColumn("neuraltype", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuraltype)
            Me.columnneuralfilter = New Global.System.Data.DataColumn("neuralfilter", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnneuralfilter)
            Me.columnignoregpu = New Global.System.Data.DataColumn("ignoregpu", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnignoregpu)
            Me.columnsecondstream = New Global.System.Data.DataColumn("secondstream", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnsecondstream)
            Me.columnstreamindex = New Global.System.Data.DataColumn("streamindex", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnstreamindex)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columndeviceid, Me.columnstreamid}, true))
            Me.columndeviceid.AllowDBNull = false
            Me.columnstreamid.AllowDBNull = false
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Function NewSTREAMSRow() As STREAMSRow
            Return CType(Me.NewRow,STREAMSRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New STREAMSRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(STREAMSRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.STREAMSRowChangedEvent) Is Nothing) Then
                RaiseEvent STREAMSRowChanged(Me, New STREAMSRowChangeEvent(CType(e.Row,STREAMSRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.STREAMSRowChangingEvent) Is Nothing) Then
                RaiseEvent STREAMSRowChanging(Me, New STREAMSRowChangeEvent(CType(e.Row,STREAMSRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.STREAMSRowDeletedEvent) Is Nothing) Then
                RaiseEvent STREAMSRowDeleted(Me, New STREAMSRowChangeEvent(CType(e.Row,STREAMSRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.STREAMSRowDeletingEvent) Is Nothing) Then
                RaiseEvent STREAMSRowDeleting(Me, New STREAMSRowChangeEvent(CType(e.Row,STREAMSRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Sub RemoveSTREAMSRow(ByVal row As STREAMSRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As MainServerDataSet = New MainServerDataSet()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "STREAMSDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class ADMINEMAILDataTable
        Inherits AutoDataTable(Of ADMINEMAILRow)
        
        Private columnid As Global.System.Data.DataColumn
        
        Private columnserver As Global.System.Data.DataColumn
        
        Private columnaddressfrom As Global.System.Data.DataColumn
        
        Private columnaddressto As Global.System.Data.DataColumn
        
        Private columnusername As Global.System.Data.DataColumn
        
        Private columnpassword As Global.System.Data.DataColumn
        
        Private columnnotifications As Global.System.Data.DataColumn
        
        Private columntls As Global.System.Data.DataColumn
        
        Private columnsmtp As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "ADMINEMAIL"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public ReadOnly Property idColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnid
            End Get
        End Property
        
    End Class
    
End Class
