Option Strict Off
Option Explicit On

Partial Public Class MainAdministratorDataSet
    Inherits Global.System.Data.DataSet
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tableSERVERS = CType(MyBase.Tables("SERVERS"),SERVERSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSERVERS) Is Nothing) Then
                Me.tableSERVERS.InitVars
            End If
        End If
        Me.tableUSERS = CType(MyBase.Tables("USERS"),USERSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableUSERS) Is Nothing) Then
                Me.tableUSERS.InitVars
            End If
        End If
        Me.tableEVENTDEVICES = CType(MyBase.Tables("EVENTDEVICES"),EVENTDEVICESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTDEVICES) Is Nothing) Then
                Me.tableEVENTDEVICES.InitVars
            End If
        End If
        Me.tableEVENTOUTPUT = CType(MyBase.Tables("EVENTOUTPUT"),EVENTOUTPUTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTOUTPUT) Is Nothing) Then
                Me.tableEVENTOUTPUT.InitVars
            End If
        End If
        Me.tableEVENTPTZ = CType(MyBase.Tables("EVENTPTZ"),EVENTPTZDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTPTZ) Is Nothing) Then
                Me.tableEVENTPTZ.InitVars
            End If
        End If
        Me.tableEVENTMAIL = CType(MyBase.Tables("EVENTMAIL"),EVENTMAILDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTMAIL) Is Nothing) Then
                Me.tableEVENTMAIL.InitVars
            End If
        End If
        Me.tableUSERPROFILES = CType(MyBase.Tables("USERPROFILES"),USERPROFILESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableUSERPROFILES) Is Nothing) Then
                Me.tableUSERPROFILES.InitVars
            End If
        End If
        Me.tableSHAREDVIEWS = CType(MyBase.Tables("SHAREDVIEWS"),SHAREDVIEWSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSHAREDVIEWS) Is Nothing) Then
                Me.tableSHAREDVIEWS.InitVars
            End If
        End If
        Me.tableSHAREDVIEWDEVICES = CType(MyBase.Tables("SHAREDVIEWDEVICES"),SHAREDVIEWDEVICESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSHAREDVIEWDEVICES) Is Nothing) Then
                Me.tableSHAREDVIEWDEVICES.InitVars
            End If
        End If
        Me.tableSMTP = CType(MyBase.Tables("SMTP"),SMTPDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSMTP) Is Nothing) Then
                Me.tableSMTP.InitVars
            End If
        End If
        Me.tableDEVICEEVENTSOURCES = CType(MyBase.Tables("DEVICEEVENTSOURCES"),DEVICEEVENTSOURCESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICEEVENTSOURCES) Is Nothing) Then
                Me.tableDEVICEEVENTSOURCES.InitVars
            End If
        End If
        Me.tableEVENTCHANNEL = CType(MyBase.Tables("EVENTCHANNEL"),EVENTCHANNELDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTCHANNEL) Is Nothing) Then
                Me.tableEVENTCHANNEL.InitVars
            End If
        End If
        Me.tableOBJECTS = CType(MyBase.Tables("OBJECTS"),OBJECTSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableOBJECTS) Is Nothing) Then
                Me.tableOBJECTS.InitVars
            End If
        End If
        Me.tableOBJECTELEMENTS = CType(MyBase.Tables("OBJECTELEMENTS"),OBJECTELEMENTSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableOBJECTELEMENTS) Is Nothing) Then
                Me.tableOBJECTELEMENTS.InitVars
            End If
        End If
        Me.tableSYSTEM2 = CType(MyBase.Tables("SYSTEM2"),SYSTEM2DataTable)
        If (initTable = true) Then
            If (Not (Me.tableSYSTEM2) Is Nothing) Then
                Me.tableSYSTEM2.InitVars
            End If
        End If
        Me.tableSNMP = CType(MyBase.Tables("SNMP"),SNMPDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSNMP) Is Nothing) Then
                Me.tableSNMP.InitVars
            End If
        End If
        Me.tableVIDEOWALL = CType(MyBase.Tables("VIDEOWALL"),VIDEOWALLDataTable)
        If (initTable = true) Then
            If (Not (Me.tableVIDEOWALL) Is Nothing) Then
                Me.tableVIDEOWALL.InitVars
            End If
        End If
        Me.tableMEDIATYPES = CType(MyBase.Tables("MEDIATYPES"),MEDIATYPESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMEDIATYPES) Is Nothing) Then
                Me.tableMEDIATYPES.InitVars
            End If
        End If
        Me.tableRESOLUTIONS = CType(MyBase.Tables("RESOLUTIONS"),RESOLUTIONSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableRESOLUTIONS) Is Nothing) Then
                Me.tableRESOLUTIONS.InitVars
            End If
        End If
        Me.tableDEVICETYPES = CType(MyBase.Tables("DEVICETYPES"),DEVICETYPESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICETYPES) Is Nothing) Then
                Me.tableDEVICETYPES.InitVars
            End If
        End If
        Me.tableDEVICETYPEMEDIATYPES = CType(MyBase.Tables("DEVICETYPEMEDIATYPES"),DEVICETYPEMEDIATYPESDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICETYPEMEDIATYPES) Is Nothing) Then
                Me.tableDEVICETYPEMEDIATYPES.InitVars
            End If
        End If
        Me.tableDEVICETYPERESOLUTIONS = CType(MyBase.Tables("DEVICETYPERESOLUTIONS"),DEVICETYPERESOLUTIONSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICETYPERESOLUTIONS) Is Nothing) Then
                Me.tableDEVICETYPERESOLUTIONS.InitVars
            End If
        End If
        Me.tableDEVICEBRANDS = CType(MyBase.Tables("DEVICEBRANDS"),DEVICEBRANDSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICEBRANDS) Is Nothing) Then
                Me.tableDEVICEBRANDS.InitVars
            End If
        End If
        Me.tableDYNAMICSCHEDULE = CType(MyBase.Tables("DYNAMICSCHEDULE"),DYNAMICSCHEDULEDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDYNAMICSCHEDULE) Is Nothing) Then
                Me.tableDYNAMICSCHEDULE.InitVars
            End If
        End If
        Me.tableSHAREDGROUPS = CType(MyBase.Tables("SHAREDGROUPS"),SHAREDGROUPSDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSHAREDGROUPS) Is Nothing) Then
                Me.tableSHAREDGROUPS.InitVars
            End If
        End If
        Me.tableIPFILTER = CType(MyBase.Tables("IPFILTER"),IPFILTERDataTable)
        If (initTable = true) Then
            If (Not (Me.tableIPFILTER) Is Nothing) Then
                Me.tableIPFILTER.InitVars
            End If
        End If
        Me.tableCLUSTER = CType(MyBase.Tables("CLUSTER"),CLUSTERDataTable)
        If (initTable = true) Then
            If (Not (Me.tableCLUSTER) Is Nothing) Then
                Me.tableCLUSTER.InitVars
            End If
        End If
        Me.tableUSERGROUP = CType(MyBase.Tables("USERGROUP"),USERGROUPDataTable)
        If (initTable = true) Then
            If (Not (Me.tableUSERGROUP) Is Nothing) Then
                Me.tableUSERGROUP.InitVars
            End If
        End If
        Me.tableEVENTURL = CType(MyBase.Tables("EVENTURL"),EVENTURLDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTURL) Is Nothing) Then
                Me.tableEVENTURL.InitVars
            End If
        End If
        Me.tableCUSTOMBUTTON = CType(MyBase.Tables("CUSTOMBUTTON"),CUSTOMBUTTONDataTable)
        If (initTable = true) Then
            If (Not (Me.tableCUSTOMBUTTON) Is Nothing) Then
                Me.tableCUSTOMBUTTON.InitVars
            End If
        End If
        Me.tableDEWARP = CType(MyBase.Tables("DEWARP"),DEWARPDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEWARP) Is Nothing) Then
                Me.tableDEWARP.InitVars
            End If
        End If
        Me.tableDOCUMENT = CType(MyBase.Tables("DOCUMENT"),DOCUMENTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDOCUMENT) Is Nothing) Then
                Me.tableDOCUMENT.InitVars
            End If
        End If
        Me.tableVIDEOWALLMAIN = CType(MyBase.Tables("VIDEOWALLMAIN"),VIDEOWALLMAINDataTable)
        If (initTable = true) Then
            If (Not (Me.tableVIDEOWALLMAIN) Is Nothing) Then
                Me.tableVIDEOWALLMAIN.InitVars
            End If
        End If
        Me.tableEVENTTEXT = CType(MyBase.Tables("EVENTTEXT"),EVENTTEXTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTTEXT) Is Nothing) Then
                Me.tableEVENTTEXT.InitVars
            End If
        End If
        Me.tableURL = CType(MyBase.Tables("URL"),URLDataTable)
        If (initTable = true) Then
            If (Not (Me.tableURL) Is Nothing) Then
                Me.tableURL.InitVars
            End If
        End If
        Me.tableEVENTRESET = CType(MyBase.Tables("EVENTRESET"),EVENTRESETDataTable)
        If (initTable = true) Then
            If (Not (Me.tableEVENTRESET) Is Nothing) Then
                Me.tableEVENTRESET.InitVars
            End If
        End If
        Me.tableREPORTPROFILE = CType(MyBase.Tables("REPORTPROFILE"),REPORTPROFILEDataTable)
        If (initTable = true) Then
            If (Not (Me.tableREPORTPROFILE) Is Nothing) Then
                Me.tableREPORTPROFILE.InitVars
            End If
        End If
        Me.tableREPORTTASK = CType(MyBase.Tables("REPORTTASK"),REPORTTASKDataTable)
        If (initTable = true) Then
            If (Not (Me.tableREPORTTASK) Is Nothing) Then
                Me.tableREPORTTASK.InitVars
            End If
        End If
        Me.tableFACEGROUP = CType(MyBase.Tables("FACEGROUP"),FACEGROUPDataTable)
        If (initTable = true) Then
            If (Not (Me.tableFACEGROUP) Is Nothing) Then
                Me.tableFACEGROUP.InitVars
            End If
        End If
        Me.tableDEVICECERT = CType(MyBase.Tables("DEVICECERT"),DEVICECERTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableDEVICECERT) Is Nothing) Then
                Me.tableDEVICECERT.InitVars
            End If
        End If
        Me.tableLDAPSYNC = CType(MyBase.Tables("LDAPSYNC"),LDAPSYNCDataTable)
        If (initTable = true) Then
            If (Not (Me.tableLDAPSYNC) Is Nothing) Then
                Me.tableLDAPSYNC.InitVars
            End If
        End If
        Me.tableGUARD = CType(MyBase.Tables("GUARD"),GUARDDataTable)
        If (initTable = true) Then
            If (Not (Me.tableGUARD) Is Nothing) Then
                Me.tableGUARD.InitVars
            End If
        End If
        Me.tableMAPFOLDER = CType(MyBase.Tables("MAPFOLDER"),MAPFOLDERDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMAPFOLDER) Is Nothing) Then
                Me.tableMAPFOLDER.InitVars
            End If
        End If
        Me.tableMAPLEVEL = CType(MyBase.Tables("MAPLEVEL"),MAPLEVELDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMAPLEVEL) Is Nothing) Then
                Me.tableMAPLEVEL.InitVars
            End If
        End If
        Me.tablePLATELIST = CType(MyBase.Tables("PLATELIST"),PLATELISTDataTable)
        If (initTable = true) Then
            If (Not (Me.tablePLATELIST) Is Nothing) Then
                Me.tablePLATELIST.InitVars
            End If
        End If
        Me.tableCUSTOMOBJECT = CType(MyBase.Tables("CUSTOMOBJECT"),CUSTOMOBJECTDataTable)
        If (initTable = true) Then
            If (Not (Me.tableCUSTOMOBJECT) Is Nothing) Then
                Me.tableCUSTOMOBJECT.InitVars
            End If
        End If
        Me.tableAKVDEVICE = CType(MyBase.Tables("AKVDEVICE"),AKVDEVICEDataTable)
        If (initTable = true) Then
            If (Not (Me.tableAKVDEVICE) Is Nothing) Then
                Me.tableAKVDEVICE.InitVars
            End If
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Sub InitClass()
        Me.DataSetName = "MainAdministratorDataSet"
        Me.Prefix = ""
        Me.Namespace = "http://nortevio.example/schema/mainadmin.xsd"
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tableSERVERS = New SERVERSDataTable()
        MyBase.Tables.Add(Me.tableSERVERS)
        Me.tableUSERS = New USERSDataTable()
        MyBase.Tables.Add(Me.tableUSERS)
        Me.tableEVENTDEVICES = New EVENTDEVICESDataTable()
        MyBase.Tables.Add(Me.tableEVENTDEVICES)
        Me.tableEVENTOUTPUT = New EVENTOUTPUTDataTable()
        MyBase.Tables.Add(Me.tableEVENTOUTPUT)
        Me.tableEVENTPTZ = New EVENTPTZDataTable()
        MyBase.Tables.Add(Me.tableEVENTPTZ)
        Me.tableEVENTMAIL = New EVENTMAILDataTable()
        MyBase.Tables.Add(Me.tableEVENTMAIL)
        Me.tableUSERPROFILES = New USERPROFILESDataTable()
        MyBase.Tables.Add(Me.tableUSERPROFILES)
        Me.tableSHAREDVIEWS = New SHAREDVIEWSDataTable()
        MyBase.Tables.Add(Me.tableSHAREDVIEWS)
        Me.tableSHAREDVIEWDEVICES = New SHAREDVIEWDEVICESDataTable()
        MyBase.Tables.Add(Me.tableSHAREDVIEWDEVICES)
        Me.tableSMTP = New SMTPDataTable()
        MyBase.Tables.Add(Me.tableSMTP)
        Me.tableDEVICEEVENTSOURCES = New DEVICEEVENTSOURCESDataTable()
        MyBase.Tables.Add(Me.tableDEVICEEVENTSOURCES)
        Me.tableEVENTCHANNEL = New EVENTCHANNELDataTable()
        MyBase.Tables.Add(Me.tableEVENTCHANNEL)
        Me.tableOBJECTS = New OBJECTSDataTable()
        MyBase.Tables.Add(Me.tableOBJECTS)
        Me.tableOBJECTELEMENTS = New OBJECTELEMENTSDataTable()
        MyBase.Tables.Add(Me.tableOBJECTELEMENTS)
        Me.tableSYSTEM2 = New SYSTEM2DataTable()
        MyBase.Tables.Add(Me.tableSYSTEM2)
        Me.tableSNMP = New SNMPDataTable()
        MyBase.Tables.Add(Me.tableSNMP)
        Me.tableVIDEOWALL = New VIDEOWALLDataTable()
        MyBase.Tables.Add(Me.tableVIDEOWALL)
        Me.tableMEDIATYPES = New MEDIATYPESDataTable()
        MyBase.Tables.Add(Me.tableMEDIATYPES)
        Me.tableRESOLUTIONS = New RESOLUTIONSDataTable()
        MyBase.Tables.Add(Me.tableRESOLUTIONS)
        Me.tableDEVICETYPES = New DEVICETYPESDataTable()
        MyBase.Tables.Add(Me.tableDEVICETYPES)
        Me.tableDEVICETYPEMEDIATYPES = New DEVICETYPEMEDIATYPESDataTable()
        MyBase.Tables.Add(Me.tableDEVICETYPEMEDIATYPES)
        Me.tableDEVICETYPERESOLUTIONS = New DEVICETYPERESOLUTIONSDataTable()
        MyBase.Tables.Add(Me.tableDEVICETYPERESOLUTIONS)
        Me.tableDEVICEBRANDS = New DEVICEBRANDSDataTable()
        MyBase.Tables.Add(Me.tableDEVICEBRANDS)
        Me.tableDYNAMICSCHEDULE = New DYNAMICSCHEDULEDataTable()
        MyBase.Tables.Add(Me.tableDYNAMICSCHEDULE)
        Me.tableSHAREDGROUPS = New SHAREDGROUPSDataTable()
        MyBase.Tables.Add(Me.tableSHAREDGROUPS)
        Me.tableIPFILTER = New IPFILTERDataTable()
        MyBase.Tables.Add(Me.tableIPFILTER)
        Me.tableCLUSTER = New CLUSTERDataTable()
        MyBase.Tables.Add(Me.tableCLUSTER)
        Me.tableUSERGROUP = New USERGROUPDataTable()
        MyBase.Tables.Add(Me.tableUSERGROUP)
        Me.tableEVENTURL = New EVENTURLDataTable()
        MyBase.Tables.Add(Me.tableEVENTURL)
        Me.tableCUSTOMBUTTON = New CUSTOMBUTTONDataTable()
        MyBase.Tables.Add(Me.tableCUSTOMBUTTON)
        Me.tableDEWARP = New DEWARPDataTable()
        MyBase.Tables.Add(Me.tableDEWARP)
        Me.tableDOCUMENT = New DOCUMENTDataTable()
        MyBase.Tables.Add(Me.tableDOCUMENT)
        Me.tableVIDEOWALLMAIN = New VIDEOWALLMAINDataTable()
        MyBase.Tables.Add(Me.tableVIDEOWALLMAIN)
        Me.tableEVENTTEXT = New EVENTTEXTDataTable()
        MyBase.Tables.Add(Me.tableEVENTTEXT)
        Me.tableURL = New URLDataTable()
        MyBase.Tables.Add(Me.tableURL)
        Me.tableEVENTRESET = New EVENTRESETDataTable()
        MyBase.Tables.Add(Me.tableEVENTRESET)
        Me.tableREPORTPROFILE = New REPORTPROFILEDataTable()
        MyBase.Tables.Add(Me.tableREPORTPROFILE)
        Me.tableREPORTTASK = New REPORTTASKDataTable()
        MyBase.Tables.Add(Me.tableREPORTTASK)
        Me.tableFACEGROUP = New FACEGROUPDataTable()
        MyBase.Tables.Add(Me.tableFACEGROUP)
        Me.tableDEVICECERT = New DEVICECERTDataTable()
        MyBase.Tables.Add(Me.tableDEVICECERT)
        Me.tableLDAPSYNC = New LDAPSYNCDataTable()
        MyBase.Tables.Add(Me.tableLDAPSYNC)
        Me.tableGUARD = New GUARDDataTable()
        MyBase.Tables.Add(Me.tableGUARD)
        Me.tableMAPFOLDER = New MAPFOLDERDataTable()
        MyBase.Tables.Add(Me.tableMAPFOLDER)
        Me.tableMAPLEVEL = New MAPLEVELDataTable()
        MyBase.Tables.Add(Me.tableMAPLEVEL)
        Me.tablePLATELIST = New PLATELISTDataTable()
        MyBase.Tables.Add(Me.tablePLATELIST)
        Me.tableCUSTOMOBJECT = New CUSTOMOBJECTDataTable()
        MyBase.Tables.Add(Me.tableCUSTOMOBJECT)
        Me.tableAKVDEVICE = New AKVDEVICEDataTable()
        MyBase.Tables.Add(Me.tableAKVDEVICE)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSERVERS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeUSERS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTDEVICES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTOUTPUT() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTPTZ() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTMAIL() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeUSERPROFILES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSHAREDVIEWS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSHAREDVIEWDEVICES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSMTP() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDEVICEEVENTSOURCES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTCHANNEL() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeOBJECTS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeOBJECTELEMENTS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSYSTEM2() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSNMP() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeVIDEOWALL() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeMEDIATYPES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeRESOLUTIONS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDEVICETYPES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDEVICETYPEMEDIATYPES() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDEVICETYPERESOLUTIONS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDEVICEBRANDS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDYNAMICSCHEDULE() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeSHAREDGROUPS() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeIPFILTER() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeCLUSTER() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeUSERGROUP() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTURL() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeCUSTOMBUTTON() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDEWARP() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDOCUMENT() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeVIDEOWALLMAIN() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTTEXT() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeURL() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeEVENTRESET() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeREPORTPROFILE() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeREPORTTASK() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeFACEGROUP() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeDEVICECERT() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeLDAPSYNC() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeGUARD() As Boolean
        Return false
    End Function
    
End Class
