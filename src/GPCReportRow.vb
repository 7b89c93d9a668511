' Defines a COM-visible record object for the GPCREPORTROW table that has very little logic of its
' own. It wraps a generic data object obtained from the connection and forwards nearly every
' ISAFObject member to it. Setting SAFConnect is the step that creates that inner object, makes
' this wrapper its parent and runs InitFields, which lays out the columns, the foreign-key columns
' and the one-to-one link fields and then sets the SELECT query. Every other member except SAFType
' and Parent touches mData, so SAFConnect must be set first. The wrapper adds behaviour in a few
' places: dotted names in the Field setter write into linked records, Update and IsValid keep the
' last error text, and Attributes answers the default index list, the error text and the add and
' delete permissions itself.
Option Explicit

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The class exposes no generated class interface, so COM clients that create it through the ProgId
''' get ISAFObject as its default interface. Every member below is Private and implements that
''' interface, so .NET callers must also go through an ISAFObject reference.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> <System.Runtime.InteropServices.ProgId("GPCReportRow_NET.GPCReportRow")> <System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class GPCReportRow
    Implements ISAFObject
 
    ''' <summary>
    ''' Connection supplied through the SAFConnect setter. Execute and the DefaultParams attribute
    ''' use its Parent to build new parameter sets, and its GetISAFObjectImpl supplies mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Generic data object that holds the fields, the query and the current record. It stays
    ''' Nothing until SAFConnect is first set, and almost every member of this class dereferences
    ''' it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent as assigned by the caller. It is kept here only and is not passed on to mData, whose
    ''' own Parent is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text read from mData after a failed Update or IsValid. It starts empty and is
    ''' what the getter returns for SAFObjectAttributeErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = "" 
    
    
    ''' <summary>
    ''' Forwards a named command to mData. When no parameter set is given, an empty one is built
    ''' from the connection, and if pID is non-zero it gets pID under ID with the sub-key "1". For
    ''' example, Execute(name, Nothing, 42) passes a new set holding 42 there. When the caller
    ''' supplies params, pID is ignored. Because params is ByRef, a caller that passes a variable
    ''' holding Nothing gets the newly built set back in that variable. The name reaches mData
    ''' unchanged.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        
        Dim lName As String = name
        'NO override
        
        Return mData.Execute(name, params)
    End Function
    
    ''' <summary>
    ''' Rebuilds the column layout of mData and then sets its query. It runs once per wrapper, from
    ''' the SAFConnect setter right after mData is created, so the layout is in place before Init or
    ''' any navigation. It defines ten value columns, 24 integer foreign-key columns that are all
    ''' not null, and 24 SAFLink fields, one per key column, each added after its key. NAME and CODE
    ''' are the only mandatory columns. ID, SYS_FLAGS and all foreign keys carry no
    ''' SAFFieldUpdatable attribute.
    ''' </summary>
    Private Sub InitFields()
        
        Dim lFields As ISAFFields = mData.Fields
        Dim lField As ISAFField
        
        ' Clearing first makes the field list exactly the definitions that follow, whatever fields
        ' the freshly obtained data object may already carry.
        lFields.Clear
        
        'ID
        lField = lFields.newField()
        ' ID is the only column flagged as primary key and given SAFPrimaryKeyIndex. The
        ' DefaultParams attribute names the same column as Clustered and Primary, so a change to
        ' the key has to be made in both places.
        With lField
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldPrimaryKey) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .IndexType = IndexTypeEnum.SAFPrimaryKeyIndex
        End With
        lFields.Add(lField)
        
        'SYS_FLAGS
        lField = lFields.newField()
        ' SYS_FLAGS must be non-null yet, like ID, is not flagged updatable.
        With lField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
        End With
        lFields.Add(lField)
        
        'UNITPRICE
        lField = lFields.newField()
        ' UNITPRICE, QUANTITY, FORMULAQUANTITY, FORMULAAMOUNT and AMOUNT are the five SAFFloat
        ' columns. All are updatable, and none carries a not-null or mandatory flag, so each may
        ' be left empty.
        With lField
            .Name = "UNITPRICE"
            .FType = SAFDataType.SAFFloat
            .attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True
        End With
        lFields.Add(lField)
        
        'QUANTITY
        lField = lFields.newField()
        With lField
            .Name = "QUANTITY"
            .FType = SAFDataType.SAFFloat
            .attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True
        End With
        lFields.Add(lField)
        
        'NAME
        lField = lFields.newField()
        ' NAME and CODE both have Size 127 and are the only fields flagged SAFFieldMandatory as
        ' well as updatable.
        With lField
            .Name = "NAME"
            .FType = SAFDataType.SAFString
            .Size =127 
            .attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True
            
        End With
        lFields.Add(lField)
        
        'FORMULAQUANTITY
        lField = lFields.newField()
        With lField
            .Name = "FORMULAQUANTITY"
            .FType = SAFDataType.SAFFloat
            .attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True
        End With
        lFields.Add(lField)
        
        'FORMULAAMOUNT
        lField = lFields.newField()
        With lField
            .Name = "FORMULAAMOUNT"
            .FType = SAFDataType.SAFFloat
            .attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True
        End With
        lFields.Add(lField)
        
        'FORMULA
        lField = lFields.newField()
        With lField
            ' FORMULA is optional text of Size 255 that sits beside the FORMULAQUANTITY and
            ' FORMULAAMOUNT numbers. Nothing in this class evaluates it or derives those numbers
            ' from it.
            .Name = "FORMULA"
            .FType = SAFDataType.SAFString
            .Size =255 
            .attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True
            
        End With
        lFields.Add(lField)
        
        'CODE
        lField = lFields.newField()
        With lField
            .Name = "CODE"
            .FType = SAFDataType.SAFString
            .Size =127 
            .attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True
            
        End With
        lFields.Add(lField)
        
        'AMOUNT
        lField = lFields.newField()
        With lField
            .Name = "AMOUNT"
            .FType = SAFDataType.SAFFloat
            .attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True
        End With
        lFields.Add(lField)
        
        'IDGPCREPORT
        lField = lFields.newField()
        ' Every foreign key ID is not null. Only the ones given SAFNormalIndex also appear in
        ' the index list under SAFObjectAttributeDefaultParams.
        With lField
            ' IDGPCREPORT is the first of the 24 foreign-key columns. Nine of them get
            ' SAFNormalIndex and fifteen get no index type.
            .Name = "IDGPCREPORT"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDGAREGISTER1
        lField = lFields.newField()
        ' The ten register keys, IDGAREGISTER1 to 5 and IDGBREGISTER1 to 5, share one pattern:
        ' integer, not null, foreign key, no index type. Each one backs the link field of the same
        ' name without the ID prefix.
        With lField
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGAREGISTER2
        lField = lFields.newField()
        With lField
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGAREGISTER3
        lField = lFields.newField()
        With lField
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGAREGISTER4
        lField = lFields.newField()
        With lField
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGAREGISTER5
        lField = lFields.newField()
        With lField
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGBREGISTER1
        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGBREGISTER2
        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGBREGISTER3
        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGBREGISTER4
        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGBREGISTER5
        lField = lFields.newField()
        With lField
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGRTAX
        lField = lFields.newField()
        ' IDGRTAX, IDGRUNIT, IDDRSTORE, IDWORKER and IDGDCONTRACT have no index type either. Of
        ' the keys outside the register group, only these five are missing from the DefaultParams
        ' index list.
        With lField
            .Name = "IDGRTAX"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGRUNIT
        lField = lFields.newField()
        With lField
            .Name = "IDGRUNIT"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDDRSTORE
        lField = lFields.newField()
        With lField
            .Name = "IDDRSTORE"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGRARTICLE
        lField = lFields.newField()
        With lField
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDGRDEPARTMENT
        lField = lFields.newField()
        With lField
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDGRPROJECT
        lField = lFields.newField()
        With lField
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDBRACCOUNT
        lField = lFields.newField()
        With lField
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDWORKER
        lField = lFields.newField()
        ' IDWORKER backs the WORKER link, which loads an EREMPLOYEE record rather than an object
        ' named after the field.
        With lField
            .Name = "IDWORKER"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'IDGRCOMPANY
        lField = lFields.newField()
        With lField
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDSDINVOICEROW
        lField = lFields.newField()
        With lField
            .Name = "IDSDINVOICEROW"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDGROBJECTCATROW
        lField = lFields.newField()
        With lField
            .Name = "IDGROBJECTCATROW"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDGDCONTRACTROW
        lField = lFields.newField()
        With lField
            .Name = "IDGDCONTRACTROW"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex        
        End With
        lFields.Add(lField)

        'IDGDCONTRACT
        lField = lFields.newField()
        With lField
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.SAFInteger
            .attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
            .attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                      
        End With
        lFields.Add(lField)

        'GPCREPORT
        lField = lFields.newField()
        ' Each SAFLink field links one-to-one to the record whose ID matches the key column named
        ' in LinkProperty.Value. That name must match a key field defined above.
        With lField
            ' For a row whose IDGPCREPORT holds 12, this link resolves to the GPCREPORT record
            ' with ID 12. The same ID=<?> query and the same pairing of ID with a key column
            ' repeat for all 24 link fields below.
            .Name = "GPCREPORT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GPCREPORT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGPCREPORT"
            End With
        End With
        lFields.Add(lField)

        'GAREGISTER1
        lField = lFields.newField()
        ' The link field name is what the Field setter takes as the part before the dot. For
        ' example, a write to "GAREGISTER1.X" reaches field X of the linked GAREGISTER1 object.
        With lField
            .Name = "GAREGISTER1"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        lFields.Add(lField)

        'GAREGISTER2
        lField = lFields.newField()
        With lField
            .Name = "GAREGISTER2"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        lFields.Add(lField)

        'GAREGISTER3
        lField = lFields.newField()
        With lField
            .Name = "GAREGISTER3"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        lFields.Add(lField)

        'GAREGISTER4
        lField = lFields.newField()
        With lField
            .Name = "GAREGISTER4"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        lFields.Add(lField)

        'GAREGISTER5
        lField = lFields.newField()
        With lField
            .Name = "GAREGISTER5"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        lFields.Add(lField)

        'GBREGISTER1
        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER1"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        lFields.Add(lField)

        'GBREGISTER2
        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER2"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        lFields.Add(lField)

        'GBREGISTER3
        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER3"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        lFields.Add(lField)

        'GBREGISTER4
        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER4"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        lFields.Add(lField)

        'GBREGISTER5
        lField = lFields.newField()
        With lField
            .Name = "GBREGISTER5"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        lFields.Add(lField)

        'GRTAX
        lField = lFields.newField()
        With lField
            .Name = "GRTAX"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        lFields.Add(lField)

        'GRUNIT
        lField = lFields.newField()
        With lField
            .Name = "GRUNIT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRUNIT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRUNIT"
            End With
        End With
        lFields.Add(lField)

        'DRSTORE
        lField = lFields.newField()
        With lField
            .Name = "DRSTORE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        lFields.Add(lField)

        'GRARTICLE
        lField = lFields.newField()
        With lField
            .Name = "GRARTICLE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        lFields.Add(lField)

        'GRDEPARTMENT
        lField = lFields.newField()
        With lField
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        lFields.Add(lField)

        'GRPROJECT
        lField = lFields.newField()
        With lField
            .Name = "GRPROJECT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        lFields.Add(lField)

        'BRACCOUNT
        lField = lFields.newField()
        With lField
            .Name = "BRACCOUNT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        lFields.Add(lField)

        'WORKER
        lField = lFields.newField()
        ' WORKER is the one link whose LinkObject differs from its field name. Dotted paths still
        ' use WORKER, as in "WORKER.X", while EREMPLOYEE is only the object that gets loaded.
        With lField
            .Name = "WORKER"
            .FType = SAFDataType.SAFLink
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        lFields.Add(lField)

        'GRCOMPANY
        lField = lFields.newField()
        With lField
            .Name = "GRCOMPANY"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        lFields.Add(lField)

        'SDINVOICEROW
        lField = lFields.newField()
        With lField
            .Name = "SDINVOICEROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "SDINVOICEROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSDINVOICEROW"
            End With
        End With
        lFields.Add(lField)

        'GROBJECTCATROW
        lField = lFields.newField()
        With lField
            .Name = "GROBJECTCATROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GROBJECTCATROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGROBJECTCATROW"
            End With
        End With
        lFields.Add(lField)

        'GDCONTRACTROW
        lField = lFields.newField()
        With lField
            .Name = "GDCONTRACTROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GDCONTRACTROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACTROW"
            End With
        End With
        lFields.Add(lField)

        'GDCONTRACT
        lField = lFields.newField()
        With lField
            .Name = "GDCONTRACT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        lFields.Add(lField)
        
        'NO OVERRIDE
        
        mData.Query = ("SELECT * FROM GPCREPORTROW")
        
        
    End Sub
    
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Returns a fixed type name without touching mData, so it can be read before
            ' SAFConnect is set.
            SAFType = "GPCReportRow"
        End Get
    End Property
    
    ''' <summary>
    ''' Delegates to mData with no preparation of its own. It relies on InitFields having run
    ''' through the SAFConnect setter, so the connection must be set before this is called.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function
    
    ''' <summary>
    ''' Nothing in this method checks SAFObjectAttributeAllowAddNew before delegating. The False
    ''' answer for that attribute comes only from the Attributes getter.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        'NO Override
        Return mData.AddNew()
    End Function
    
    ''' <summary>
    ''' Returns mData's result unchanged. On failure it copies mData's error text into
    ''' mErrorDescription before returning. On success it leaves the earlier text in place.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim lUpdate As Boolean
        'NO Override
        lUpdate = mData.Update()
        If Not lUpdate Then mErrorDescription = CType(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription),String)
        
        
        
        Return lUpdate
    End Function
    
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    
    ''' <summary>
    ''' As with AddNew, SAFObjectAttributeAllowDelete is not checked here before mData deletes the
    ''' current record.
    ''' </summary>
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
    
    ''' <summary>
    ''' Move, FirstRec, LastRec, PrevRec and NextRec all act on mData's cursor, which is the record
    ''' that Field, BOF, EOF, Bookmark and IsValid read. The offset and start arguments are passed
    ''' through untouched.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off,start)
    End Function
    
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function
    
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
    
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function
    
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    
    ''' <summary>
    ''' Passes the three flags through with the same defaults: memberQuery True, deep False and
    ''' localQuery False. The query text used is whatever InitFields or a later Query assignment
    ''' left in mData.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery,deep,localQuery)
    End Function

    ''' <summary>
    ''' The search text and direction go to mData unchanged. When no direction is given,
    ''' SAFFindDirectionAll is used.
    ''' </summary>
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionAll) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind,direction)
    End Function
    
    ''' <summary>
    ''' Hands the new field set to mData without rerunning InitFields. The DefaultParams index list
    ''' in Attributes is fixed text and still names the original key columns after this call.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    
    ''' <summary>
    ''' All four arguments reach mData as given, including the defaults of rows -1 and
    ''' includeBookmarks True.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows,start,fields,includeBookmarks)
    End Function
    
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            
            Return mData.Fields
        End Get
    End Property
    
    ''' <summary>
    ''' Reads go straight to mData, so on a get a dotted name is left entirely to mData. Writes take
    ''' one of three routes. Objects other than strings are assigned by reference to the named field
    ''' as given, even when the name contains a dot. Other values with a dot in the name are written
    ''' into the linked object. Everything else goes through let_Field.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
            
            
        End Get
        Set
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else 
            If InStr(1,pIndex,".") > 0 Then
                ' Before the linked object is reached, ForceQuery is switched on for the data
                ' object.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeForceQuery, True)
                ' Only the first dot splits the path. For "WORKER.ABC", InStr returns 7, so Left
                ' gives "WORKER" and Mid from position 8 gives "ABC". Any further dots stay in the
                ' remainder and are left to the linked object's own Field.
                Dim lIndex As Integer = InStr(1,pIndex,".")
                ' The part before the dot must name a SAFLink field defined in InitFields,
                ' because the cast to ISAFObject fails for a plain column.
                With CType(mData.Field(Left(pIndex,lIndex - 1)),ISAFObject)
                    ' The value is assigned through the linked object's Field property, so that
                    ' object's setter decides how it is stored.
                    .Field(Mid(pIndex,lIndex + 1)) = Value
                End With
            Else
                ' Strings and value types on plain column names are stored with mData's by-value
                ' let_Field.
                mData.let_Field(pIndex, Value)
            End If
            End If
        End Set
    End Property
    
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
            
            
        End Get
        Set
            mData.Order = Value
        End Set
    End Property
    
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
            
            
        End Get
        Set
            mData.Filter = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Reads and writes mData.Query directly. Assigning it replaces the SELECT * FROM GPCREPORTROW
    ''' text set by InitFields, and that text is not restored unless InitFields runs again.
    ''' </summary>
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
            
            
        End Get
        Set
            mData.Query = Value
        End Set
    End Property
    
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    
    ''' <summary>
    ''' Validity is decided entirely by mData.IsValid. This getter adds only the copy of the error
    ''' text on failure. A valid result is returned as True whether or not mData is at EOF.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim lIsValid As Boolean = mData.IsValid
            If Not lIsValid Then
                ' The error text is saved only on failure and is never cleared, so
                ' SAFObjectAttributeErrorDescription keeps returning the last failure text after later
                ' checks succeed.
                mErrorDescription = CType(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription),String)
                Return False
            Else
                If mData.EOF Then Return True
            End If
            Return lIsValid
        End Get
    End Property
    
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set
            mData.Bookmark = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Four indexes are answered here and never reach mData on read: DefaultParams,
    ''' ErrorDescription, AllowDelete and AllowAddNew. Every other index is read from mData.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim pParams As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeDefaultParams
                    ' The set is built afresh on each read from the connection's newISAFParams. ID
                    ' is named as both the clustered and the primary index.
                    pParams = mSAFConnect.Parent.newISAFParams()
                    'NO Override
                    
                    ParamsValue(pParams, "Clustered") = "ID"
                    ParamsValue(pParams, "Primary") = "ID"
        
                    'mandatory indexes
                    ParamsValue(pParams, "I_GPCReportRow_IDGPCREPORT", "Field_1") = "IDGPCREPORT"
                    ParamsValue(pParams, "I_GPCReportRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(pParams, "I_GPCReportRow_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
                    ParamsValue(pParams, "I_GPCReportRow_IDGRPROJECT", "Field_1") = "IDGRPROJECT"
                    ParamsValue(pParams, "I_GPCReportRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ParamsValue(pParams, "I_GPCReportRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(pParams, "I_GPCReportRow_IDSDINVOICEROW", "Field_1") = "IDSDINVOICEROW"
                    ParamsValue(pParams, "I_GPCReportRow_IDGROBJECTCATROW", "Field_1") = "IDGROBJECTCATROW"
                    ParamsValue(pParams, "I_GPCReportRow_IDGDCONTRACTROW", "Field_1") = "IDGDCONTRACTROW"
                    'NO OVERRIDE
                    
                    Return pParams
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                    
                ' Both permissions are fixed at False for this object, whatever mData itself would
                ' report for them.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowDelete
                    Return False
                
                Case ISAFObjectAttributeEnum.SAFObjectAttributeAllowAddNew
                    Return False
                
                Case Else
                    Return mData.Attributes(index)
            End Select
            
            
        End Get
        Set
            ' Setting SAFObjectAttributeDefaultParams, SAFObjectAttributeErrorDescription,
            ' SAFObjectAttributeAllowDelete or SAFObjectAttributeAllowAddNew writes to mData. The
            ' getter answers those four itself, so a value written for them is not read back
            ' through this object. As in Field, objects other than strings go by
            ' reference and everything else through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
    
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set
            mData.Tag = Value
        End Set
    End Property
    
    ''' <summary>
    ''' The setter replaces the stored connection every time. It creates mData, links it back to
    ''' this wrapper and runs InitFields only on the first call. Later assignments do not reach the
    ''' existing mData, which keeps the connection it was given first.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The new data object gets its Parent and SAFConnect before InitFields fills its
                ' fields and query.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields
                 
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Stored only on this wrapper. mData's Parent stays this object, so the chain runs from mData
    ''' to this wrapper and from here to mParent.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set
            mParent = Value
        End Set
    End Property
    
End Class
