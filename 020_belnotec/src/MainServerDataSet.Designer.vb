Option Strict Off
Option Explicit On

Partial Public Class MainServerDataSet
    Inherits Global.System.Data.DataSet
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property SECONDSTREAM() As SECONDSTREAMDataTable
        Get
            Return Me.tableSECONDSTREAM
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.BrowsableAttribute(true),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Visible)>  _
    Public Overrides Property SchemaSerializationMode() As Global.System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set
            Me._schemaSerializationMode = value
        End Set
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Tables() As Global.System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Relations() As Global.System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Public Overrides Function Clone() As Global.System.Data.DataSet
        Dim cln As MainServerDataSet = CType(MyBase.Clone,MainServerDataSet)
        cln.InitVars
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As Global.System.Xml.XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Me.Reset
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("RECORDINGRULES")) Is Nothing) Then
                MyBase.Tables.Add(New RECORDINGRULESDataTable(ds.Tables("RECORDINGRULES")))
            End If
            If (Not (ds.Tables("PRESETS")) Is Nothing) Then
                MyBase.Tables.Add(New PRESETSDataTable(ds.Tables("PRESETS")))
            End If
            If (Not (ds.Tables("EVENTSOURCES")) Is Nothing) Then
                MyBase.Tables.Add(New EVENTSOURCESDataTable(ds.Tables("EVENTSOURCES")))
            End If
            If (Not (ds.Tables("SYMBOLICNAMES")) Is Nothing) Then
                MyBase.Tables.Add(New SYMBOLICNAMESDataTable(ds.Tables("SYMBOLICNAMES")))
            End If
            If (Not (ds.Tables("TOURS")) Is Nothing) Then
                MyBase.Tables.Add(New TOURSDataTable(ds.Tables("TOURS")))
            End If
            If (Not (ds.Tables("TOURACTIONS")) Is Nothing) Then
                MyBase.Tables.Add(New TOURACTIONSDataTable(ds.Tables("TOURACTIONS")))
            End If
            If (Not (ds.Tables("MEDIASTORES")) Is Nothing) Then
                MyBase.Tables.Add(New MEDIASTORESDataTable(ds.Tables("MEDIASTORES")))
            End If
            If (Not (ds.Tables("DEVICES")) Is Nothing) Then
                MyBase.Tables.Add(New DEVICESDataTable(ds.Tables("DEVICES")))
            End If
            If (Not (ds.Tables("STREAMS")) Is Nothing) Then
                MyBase.Tables.Add(New STREAMSDataTable(ds.Tables("STREAMS")))
            End If
            If (Not (ds.Tables("ADMINEMAIL")) Is Nothing) Then
                MyBase.Tables.Add(New ADMINEMAILDataTable(ds.Tables("ADMINEMAIL")))
            End If
            If (Not (ds.Tables("NOTIFICATION")) Is Nothing) Then
                MyBase.Tables.Add(New NOTIFICATIONDataTable(ds.Tables("NOTIFICATION")))
            End If
            If (Not (ds.Tables("SYSTEM2")) Is Nothing) Then
                MyBase.Tables.Add(New SYSTEM2DataTable(ds.Tables("SYSTEM2")))
            End If
            If (Not (ds.Tables("RESTRICTIONS")) Is Nothing) Then
                MyBase.Tables.Add(New RESTRICTIONSDataTable(ds.Tables("RESTRICTIONS")))
            End If
            If (Not (ds.Tables("SPECIALDATES")) Is Nothing) Then
                MyBase.Tables.Add(New SPECIALDATESDataTable(ds.Tables("SPECIALDATES")))
            End If
            If (Not (ds.Tables("TIMESOURCE")) Is Nothing) Then
                MyBase.Tables.Add(New TIMESOURCEDataTable(ds.Tables("TIMESOURCE")))
            End If
            If (Not (ds.Tables("MOTIONCONFIGURATION")) Is Nothing) Then
                MyBase.Tables.Add(New MOTIONCONFIGURATIONDataTable(ds.Tables("MOTIONCONFIGURATION")))
            End If
            If (Not (ds.Tables("DYNAMICTYPES")) Is Nothing) Then
                MyBase.Tables.Add(New DYNAMICTYPESDataTable(ds.Tables("DYNAMICTYPES")))
            End If
            If (Not (ds.Tables("DYNAMICPROFILE")) Is Nothing) Then
                MyBase.Tables.Add(New DYNAMICPROFILEDataTable(ds.Tables("DYNAMICPROFILE")))
            End If
            If (Not (ds.Tables("DYNAMICVERSION")) Is Nothing) Then
                MyBase.Tables.Add(New DYNAMICVERSIONDataTable(ds.Tables("DYNAMICVERSION")))
            End If
            If (Not (ds.Tables("DYNAMICADDRESS")) Is Nothing) Then
                MyBase.Tables.Add(New DYNAMICADDRESSDataTable(ds.Tables("DYNAMICADDRESS")))
            End If
            If (Not (ds.Tables("DYNAMICEVENT")) Is Nothing) Then
                MyBase.Tables.Add(New DYNAMICEVENTDataTable(ds.Tables("DYNAMICEVENT")))
            End If
            If (Not (ds.Tables("BACKUPTASK")) Is Nothing) Then
                MyBase.Tables.Add(New BACKUPTASKDataTable(ds.Tables("BACKUPTASK")))
            End If
            If (Not (ds.Tables("DEVICERECORDINGRULE")) Is Nothing) Then
                MyBase.Tables.Add(New DEVICERECORDINGRULEDataTable(ds.Tables("DEVICERECORDINGRULE")))
            End If
            If (Not (ds.Tables("COMPLEXEVENT")) Is Nothing) Then
                MyBase.Tables.Add(New COMPLEXEVENTDataTable(ds.Tables("COMPLEXEVENT")))
            End If
            If (Not (ds.Tables("TRANSACT")) Is Nothing) Then
                MyBase.Tables.Add(New TRANSACTDataTable(ds.Tables("TRANSACT")))
            End If
            If (Not (ds.Tables("OBJECTDATA")) Is Nothing) Then
                MyBase.Tables.Add(New OBJECTDATADataTable(ds.Tables("OBJECTDATA")))
            End If
            If (Not (ds.Tables("LPRMASK")) Is Nothing) Then
                MyBase.Tables.Add(New LPRMASKDataTable(ds.Tables("LPRMASK")))
            End If
            If (Not (ds.Tables("DEVICEPROP")) Is Nothing) Then
                MyBase.Tables.Add(New DEVICEPROPDataTable(ds.Tables("DEVICEPROP")))
            End If
            If (Not (ds.Tables("NEURAL")) Is Nothing) Then
                MyBase.Tables.Add(New NEURALDataTable(ds.Tables("NEURAL")))
            End If
            If (Not (ds.Tables("NEURALZONE")) Is Nothing) Then
                MyBase.Tables.Add(New NEURALZONEDataTable(ds.Tables("NEURALZONE")))
            End If
            If (Not (ds.Tables("NEURALSOURCE")) Is Nothing) Then
                MyBase.Tables.Add(New NEURALSOURCEDataTable(ds.Tables("NEURALSOURCE")))
            End If
            If (Not (ds.Tables("LPROPTION")) Is Nothing) Then
                MyBase.Tables.Add(New LPROPTIONDataTable(ds.Tables("LPROPTION")))
            End If
            If (Not (ds.Tables("NEURALANONYM")) Is Nothing) Then
                MyBase.Tables.Add(New NEURALANONYMDataTable(ds.Tables("NEURALANONYM")))
            End If
            If (Not (ds.Tables("DEVICECERT")) Is Nothing) Then
                MyBase.Tables.Add(New DEVICECERTDataTable(ds.Tables("DEVICECERT")))
            End If
            If (Not (ds.Tables("UICOPTION")) Is Nothing) Then
                MyBase.Tables.Add(New UICOPTIONDataTable(ds.Tables("UICOPTION")))
            End If
            If (Not (ds.Tables("SECONDSTREAM")) Is Nothing) Then
                MyBase.Tables.Add(New SECONDSTREAMDataTable(ds.Tables("SECONDSTREAM")))
            End If
            If (Not (ds.Tables("DEVICEGEO")) Is Nothing) Then
                MyBase.Tables.Add(New DEVICEGEODataTable(ds.Tables("DEVICEGEO")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXml(reader)
            Me.InitVars
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Friend Overloads Sub InitVars()
        Me.InitVars(true)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tableRECORDINGRULES = CType(MyBase.Tables("RECORDINGRULES"),RECORDINGRULESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableRECORDINGRULES) Is Nothing) Then
                Me.tableRECORDINGRULES.InitVars
            End If
        End If
        Me.tablePRESETS = CType(MyBase.Tables("PRESETS"),PRESETSDataTable)
        If (initTable = true) Then
            If (Not (Me.tablePRESETS) Is Nothing) Then
                Me.tablePRESETS.InitVars
            End If
        End If
        Me.tableEVENTSOURCES = CType(MyBase.Tables("EVENTSOURCES"),EVENTSOURCESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTSOURCES) Is Nothing) Then
                Me.tableEVENTSOURCES.InitVars
            End If
        End If
        Me.tableSYMBOLICNAMES = CType(MyBase.Tables("SYMBOLICNAMES"),SYMBOLICNAMESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSYMBOLICNAMES) Is Nothing) Then
                Me.tableSYMBOLICNAMES.InitVars
            End If
        End If
        Me.tableTOURS = CType(MyBase.Tables("TOURS"),TOURSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableTOURS) Is Nothing) Then
                Me.tableTOURS.InitVars
            End If
        End If
        Me.tableTOURACTIONS = CType(MyBase.Tables("TOURACTIONS"),TOURACTIONSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableTOURACTIONS) Is Nothing) Then
                Me.tableTOURACTIONS.InitVars
            End If
        End If
        Me.tableMEDIASTORES = CType(MyBase.Tables("MEDIASTORES"),MEDIASTORESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMEDIASTORES) Is Nothing) Then
                Me.tableMEDIASTORES.InitVars
            End If
        End If
        Me.tableDEVICES = CType(MyBase.Tables("DEVICES"),DEVICESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICES) Is Nothing) Then
                Me.tableDEVICES.InitVars
            End If
        End If
        Me.tableSTREAMS = CType(MyBase.Tables("STREAMS"),STREAMSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSTREAMS) Is Nothing) Then
                Me.tableSTREAMS.InitVars
            End If
        End If
        Me.tableADMINEMAIL = CType(MyBase.Tables("ADMINEMAIL"),ADMINEMAILDataTable)
        If (initTable = true) Then
            If (Not (Me.tableADMINEMAIL) Is Nothing) Then
                Me.tableADMINEMAIL.InitVars
            End If
        End If
        Me.tableNOTIFICATION = CType(MyBase.Tables("NOTIFICATION"),NOTIFICATIONDataTable)
        If (initTable = true) Then
            If (Not (Me.tableNOTIFICATION) Is Nothing) Then
                Me.tableNOTIFICATION.InitVars
            End If
        End If
        Me.tableSYSTEM2 = CType(MyBase.Tables("SYSTEM2"),SYSTEM2DataTable)
        If (initTable = true) Then
            If (Not (Me.tableSYSTEM2) Is Nothing) Then
                Me.tableSYSTEM2.InitVars
            End If
        End If
        Me.tableRESTRICTIONS = CType(MyBase.Tables("RESTRICTIONS"),RESTRICTIONSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableRESTRICTIONS) Is Nothing) Then
                Me.tableRESTRICTIONS.InitVars
            End If
        End If
        Me.tableSPECIALDATES = CType(MyBase.Tables("SPECIALDATES"),SPECIALDATESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSPECIALDATES) Is Nothing) Then
                Me.tableSPECIALDATES.InitVars
            End If
        End If
        Me.tableTIMESOURCE = CType(MyBase.Tables("TIMESOURCE"),TIMESOURCEDataTable)
        If (initTable = true) Then
            If (Not (Me.tableTIMESOURCE) Is Nothing) Then
                Me.tableTIMESOURCE.InitVars
            End If
        End If
        Me.tableMOTIONCONFIGURATION = CType(MyBase.Tables("MOTIONCONFIGURATION"),MOTIONCONFIGURATIONDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMOTIONCONFIGURATION) Is Nothing) Then
                Me.tableMOTIONCONFIGURATION.InitVars
            End If
        End If
        Me.tableDYNAMICTYPES = CType(MyBase.Tables("DYNAMICTYPES"),DYNAMICTYPESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDYNAMICTYPES) Is Nothing) Then
                Me.tableDYNAMICTYPES.InitVars
            End If
        End If
        Me.tableDYNAMICPROFILE = CType(MyBase.Tables("DYNAMICPROFILE"),DYNAMICPROFILEDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDYNAMICPROFILE) Is Nothing) Then
                Me.tableDYNAMICPROFILE.InitVars
            End If
        End If
        Me.tableDYNAMICVERSION = CType(MyBase.Tables("DYNAMICVERSION"),DYNAMICVERSIONDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDYNAMICVERSION) Is Nothing) Then
                Me.tableDYNAMICVERSION.InitVars
            End If
        End If
        Me.tableDYNAMICADDRESS = CType(MyBase.Tables("DYNAMICADDRESS"),DYNAMICADDRESSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDYNAMICADDRESS) Is Nothing) Then
                Me.tableDYNAMICADDRESS.InitVars
            End If
        End If
        Me.tableDYNAMICEVENT = CType(MyBase.Tables("DYNAMICEVENT"),DYNAMICEVENTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDYNAMICEVENT) Is Nothing) Then
                Me.tableDYNAMICEVENT.InitVars
            End If
        End If
        Me.tableBACKUPTASK = CType(MyBase.Tables("BACKUPTASK"),BACKUPTASKDataTable)
        If (initTable = true) Then
            If (Not (Me.tableBACKUPTASK) Is Nothing) Then
                Me.tableBACKUPTASK.InitVars
            End If
        End If
        Me.tableDEVICERECORDINGRULE = CType(MyBase.Tables("DEVICERECORDINGRULE"),DEVICERECORDINGRULEDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICERECORDINGRULE) Is Nothing) Then
                Me.tableDEVICERECORDINGRULE.InitVars
            End If
        End If
        Me.tableCOMPLEXEVENT = CType(MyBase.Tables("COMPLEXEVENT"),COMPLEXEVENTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableCOMPLEXEVENT) Is Nothing) Then
                Me.tableCOMPLEXEVENT.InitVars
            End If
        End If
        Me.tableTRANSACT = CType(MyBase.Tables("TRANSACT"),TRANSACTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableTRANSACT) Is Nothing) Then
                Me.tableTRANSACT.InitVars
            End If
        End If
        Me.tableOBJECTDATA = CType(MyBase.Tables("OBJECTDATA"),OBJECTDATADataTable)
        If (initTable = true) Then
            If (Not (Me.tableOBJECTDATA) Is Nothing) Then
                Me.tableOBJECTDATA.InitVars
            End If
        End If
        Me.tableLPRMASK = CType(MyBase.Tables("LPRMASK"),LPRMASKDataTable)
        If (initTable = true) Then
            If (Not (Me.tableLPRMASK) Is Nothing) Then
                Me.tableLPRMASK.InitVars
            End If
        End If
        Me.tableDEVICEPROP = CType(MyBase.Tables("DEVICEPROP"),DEVICEPROPDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICEPROP) Is Nothing) Then
                Me.tableDEVICEPROP.InitVars
            End If
        End If
        Me.tableNEURAL = CType(MyBase.Tables("NEURAL"),NEURALDataTable)
        If (initTable = true) Then
            If (Not (Me.tableNEURAL) Is Nothing) Then
                Me.tableNEURAL.InitVars
            End If
        End If
        Me.tableNEURALZONE = CType(MyBase.Tables("NEURALZONE"),NEURALZONEDataTable)
        If (initTable = true) Then
            If (Not (Me.tableNEURALZONE) Is Nothing) Then
                Me.tableNEURALZONE.InitVars
            End If
        End If
        Me.tableNEURALSOURCE = CType(MyBase.Tables("NEURALSOURCE"),NEURALSOURCEDataTable)
        If (initTable = true) Then
            If (Not (Me.tableNEURALSOURCE) Is Nothing) Then
                Me.tableNEURALSOURCE.InitVars
            End If
        End If
        Me.tableLPROPTION = CType(MyBase.Tables("LPROPTION"),LPROPTIONDataTable)
        If (initTable = true) Then
            If (Not (Me.tableLPROPTION) Is Nothing) Then
                Me.tableLPROPTION.InitVars
            End If
        End If
        Me.tableNEURALANONYM = CType(MyBase.Tables("NEURALANONYM"),NEURALANONYMDataTable)
        If (initTable = true) Then
            If (Not (Me.tableNEURALANONYM) Is Nothing) Then
                Me.tableNEURALANONYM.InitVars
            End If
        End If
        Me.tableDEVICECERT = CType(MyBase.Tables("DEVICECERT"),DEVICECERTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICECERT) Is Nothing) Then
                Me.tableDEVICECERT.InitVars
            End If
        End If
        Me.tableUICOPTION = CType(MyBase.Tables("UICOPTION"),UICOPTIONDataTable)
        If (initTable = true) Then
            If (Not (Me.tableUICOPTION) Is Nothing) Then
                Me.tableUICOPTION.InitVars
            End If
        End If
        Me.tableSECONDSTREAM = CType(MyBase.Tables("SECONDSTREAM"),SECONDSTREAMDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSECONDSTREAM) Is Nothing) Then
                Me.tableSECONDSTREAM.InitVars
            End If
        End If
        Me.tableDEVICEGEO = CType(MyBase.Tables("DEVICEGEO"),DEVICEGEODataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICEGEO) Is Nothing) Then
                Me.tableDEVICEGEO.InitVars
            End If
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Sub InitClass()
        Me.DataSetName = "MainServerDataSet"
        Me.Prefix = ""
        Me.Namespace = "http://surveillance.example/schema/mainserver.xsd"
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tableRECORDINGRULES = New RECORDINGRULESDataTable()
        MyBase.Tables.Add(Me.tableRECORDINGRULES)
        Me.tablePRESETS = New PRESETSDataTable()
        MyBase.Tables.Add(Me.tablePRESETS)
        Me.tableEVENTSOURCES = New EVENTSOURCESDataTable()
        MyBase.Tables.Add(Me.tableEVENTSOURCES)
        Me.tableSYMBOLICNAMES = New SYMBOLICNAMESDataTable()
        MyBase.Tables.Add(Me.tableSYMBOLICNAMES)
        Me.tableTOURS = New TOURSDataTable()
        MyBase.Tables.Add(Me.tableTOURS)
        Me.tableTOURACTIONS = New TOURACTIONSDataTable()
        MyBase.Tables.Add(Me.tableTOURACTIONS)
        Me.tableMEDIASTORES = New MEDIASTORESDataTable()
        MyBase.Tables.Add(Me.tableMEDIASTORES)
        Me.tableDEVICES = New DEVICESDataTable()
        MyBase.Tables.Add(Me.tableDEVICES)
        Me.tableSTREAMS = New STREAMSDataTable()
        MyBase.Tables.Add(Me.tableSTREAMS)
        Me.tableADMINEMAIL = New ADMINEMAILDataTable()
        MyBase.Tables.Add(Me.tableADMINEMAIL)
        Me.tableNOTIFICATION = New NOTIFICATIONDataTable()
        MyBase.Tables.Add(Me.tableNOTIFICATION)
        Me.tableSYSTEM2 = New SYSTEM2DataTable()
        MyBase.Tables.Add(Me.tableSYSTEM2)
        Me.tableRESTRICTIONS = New RESTRICTIONSDataTable()
        MyBase.Tables.Add(Me.tableRESTRICTIONS)
        Me.tableSPECIALDATES = New SPECIALDATESDataTable()
        MyBase.Tables.Add(Me.tableSPECIALDATES)
        Me.tableTIMESOURCE = New TIMESOURCEDataTable()
        MyBase.Tables.Add(Me.tableTIMESOURCE)
        Me.tableMOTIONCONFIGURATION = New MOTIONCONFIGURATIONDataTable()
        MyBase.Tables.Add(Me.tableMOTIONCONFIGURATION)
        Me.tableDYNAMICTYPES = New DYNAMICTYPESDataTable()
        MyBase.Tables.Add(Me.tableDYNAMICTYPES)
        Me.tableDYNAMICPROFILE = New DYNAMICPROFILEDataTable()
        MyBase.Tables.Add(Me.tableDYNAMICPROFILE)
        Me.tableDYNAMICVERSION = New DYNAMICVERSIONDataTable()
        MyBase.Tables.Add(Me.tableDYNAMICVERSION)
        Me.tableDYNAMICADDRESS = New DYNAMICADDRESSDataTable()
        MyBase.Tables.Add(Me.tableDYNAMICADDRESS)
        Me.tableDYNAMICEVENT = New DYNAMICEVENTDataTable()
        MyBase.Tables.Add(Me.tableDYNAMICEVENT)
        Me.tableBACKUPTASK = New BACKUPTASKDataTable()
        MyBase.Tables.Add(Me.tableBACKUPTASK)
        Me.tableDEVICERECORDINGRULE = New DEVICERECORDINGRULEDataTable()
        MyBase.Tables.Add(Me.tableDEVICERECORDINGRULE)
        Me.tableCOMPLEXEVENT = New COMPLEXEVENTDataTable()
        MyBase.Tables.Add(Me.tableCOMPLEXEVENT)
        Me.tableTRANSACT = New TRANSACTDataTable()
        MyBase.Tables.Add(Me.tableTRANSACT)
        Me.tableOBJECTDATA = New OBJECTDATADataTable()
        MyBase.Tables.Add(Me.tableOBJECTDATA)
        Me.tableLPRMASK = New LPRMASKDataTable()
        MyBase.Tables.Add(Me.tableLPRMASK)
        Me.tableDEVICEPROP = New DEVICEPROPDataTable()
        MyBase.Tables.Add(Me.tableDEVICEPROP)
        Me.tableNEURAL = New NEURALDataTable()
        MyBase.Tables.Add(Me.tableNEURAL)
        Me.tableNEURALZONE = New NEURALZONEDataTable()
        MyBase.Tables.Add(Me.tableNEURALZONE)
        Me.tableNEURALSOURCE = New NEURALSOURCEDataTable()
        MyBase.Tables.Add(Me.tableNEURALSOURCE)
        Me.tableLPROPTION = New LPROPTIONDataTable()
        MyBase.Tables.Add(Me.tableLPROPTION)
        Me.tableNEURALANONYM = New NEURALANONYMDataTable()
        MyBase.Tables.Add(Me.tableNEURALANONYM)
        Me.tableDEVICECERT = New DEVICECERTDataTable()
        MyBase.Tables.Add(Me.tableDEVICECERT)
        Me.tableUICOPTION = New UICOPTIONDataTable()
        MyBase.Tables.Add(Me.tableUICOPTION)
        Me.tableSECONDSTREAM = New SECONDSTREAMDataTable()
        MyBase.Tables.Add(Me.tableSECONDSTREAM)
        Me.tableDEVICEGEO = New DEVICEGEODataTable()
        MyBase.Tables.Add(Me.tableDEVICEGEO)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeRECORDINGRULES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializePRESETS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTSOURCES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSYMBOLICNAMES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeTOURS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeTOURACTIONS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeMEDIASTORES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDEVICES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSTREAMS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeADMINEMAIL() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeNOTIFICATION() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSYSTEM2() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeRESTRICTIONS() As Boolean
        Return false
    End Function
    
End Class
