' Exports, as an XML declaration, the sales and purchase invoices linked to the current SAF
' object, split between two article categories the user picks. ExportData drives the whole run. It
' fixes the file name, asks for the two categories and runs four queries: sales and purchases for
' each category. It then warns about partners without a registry code, builds the document in one
' string and writes it once. ASCII2UTF8 converts and escapes text values before they enter the
' XML, and the callback set through Callback carries every dialog, progress step and cancel.
' Option Compare Text makes string comparisons case-insensitive unless a call passes
' CompareMethod.Binary.
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFCompNET


''' <summary>
''' Implements the host's import/export plugin contract; ExportData reports through mCallback, so
''' Callback is expected to be set before an export.
''' </summary>
Public Class SAFMetsaTeatisXMLExp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Host callback for message boxes, the input dialog and progress notifications; ExportData
    ''' treats a False result from Notify as cancel.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Parameter set exposed through Properties; created in Class_Initialize with FileMask, Mode
    ''' and ErrResponse, and FileMask is rewritten by SetOptions.
    ''' </summary>
    Private me_Properties As ISAFParams
    ''' <summary>
    ''' Held only while SetOptions runs, which clears it again before returning.
    ''' </summary>
    Private me_SAFObject As ISAFObject
    'Properties for ExportData
    Private me_Selection As Object
    ''' <summary>
    ''' Target path of the current export; SetFileName may append .xml to it, while the .err log is
    ''' built from the unchanged FileName argument.
    ''' </summary>
    Private me_FileName As String
    'Properties for Create/DestroyTempFile 
    Private TempPath As String
    Private TempFile As String
    Private f As Integer
    ''' <summary>
    ''' Row filter text built by SetFilter from the selection.
    ''' </summary>
    Private tmpFilter As String


    Private WriteOnly Property Callback As ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal vNewValue As ISAFCallback)
            mCallback = vNewValue
        End Set
    End Property


    ''' <summary>
    ''' Runs one complete export and assigns no return value, so it returns Nothing; results reach
    ''' the user through mCallback, and problems are appended to FileName &amp; ".err". Control ends
    ''' in one of three ways: a cancel or refusal jumps to ExportError, a trapped error jumps to
    ''' EndWithErrors, and a finished run falls through both labels in turn.
    ''' </summary>
    Private Function ExportData(ByVal SAFObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData
        Dim i As Integer
        Dim Count As Integer
        Dim MMMSql As String
        Dim StreamW As System.IO.StreamWriter = Nothing
        Dim ErrFileStr As String = ""
        Dim Kvartal As String = ""
        Dim WarningAccepted As Boolean = False
        ' Both arrays start with no elements (upper bound -1) and grow by one for each category
        ' row below.
        Dim Metsamaterjal(-1) As String
        Dim Raieõigus(-1) As String
        Dim _err As String
        Dim MaterjalID As Integer 'ID of Mets.materjal
        Dim RaieID As Integer 'ID of Raieõigus
        Dim GRART As ISAFObject
        Dim params As ISAFParams
        Dim Company As ISAFObject
        Dim FileText As String
        Dim SAFCompanyID As Integer
        Dim StepPercent As Double
        Dim JRK As Integer
        Dim MMMQ As ISAFObject
        Dim MMOQ As ISAFObject
        Dim ROMQ As ISAFObject
        Dim ROOQ As ISAFObject
        Dim WriterOpen As Boolean

        ' Only SetFileName runs under this handler; the next statement switches to Resume Next for
        ' the prompts and queries, so their failures are skipped instead of jumping to the
        ' handler.
        On Error GoTo EndWithErrors

        me_FileName = FileName
        me_Selection = Selection
        Call SetFileName()

        On Error Resume Next

        ' Answering No ends the run without writing; otherwise the existing file is replaced
        ' later, not appended to.
        If System.IO.File.Exists(me_FileName) Then
            If mCallback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile), SAFMsgBoxStyle.MsgBoxYesNo Or SAFMsgBoxStyle.MsgBoxQuestion, "", "", 0) = SAFMsgBoxResult.No Then
                GoTo ExportError
            End If
        End If

        Call SetFilter()

        ' Loads every article category, and each code goes into both lists, so the two fields of
        ' the dialog offer the same choices.
        GRART = SAFObject.SAFConnect.Parent.InitObject("GRARTICLECAT", "", "", "", SAFRecordSetType.SAFRecordSetPermanent)
        With GRART
            .FirstRec()
            While Not .EOF
                ' ReDim Preserve grows both arrays to i+1 elements and keeps earlier codes; i
                ' starts at 0, so three categories fill indexes 0 to 2.
                ReDim Preserve Metsamaterjal(i)
                ReDim Preserve Raieõigus(i)

                Metsamaterjal(i) = .field("Code")
                Raieõigus(i) = .Field("Code")
                i = i + 1
                .NextRec()
            End While
        End With

        params = VB6Helper.VB6Helper.CreateParams()
        SAFServFunctions.ParamsValue(params, "Metsamaterjal") = Metsamaterjal

        '-- Set type of value
        SAFServFunctions.ParamsValue(params, "Metsamaterjal", "mustexist") = True
        SAFServFunctions.ParamsValue(params, "Metsamaterjal", "SelectOnly") = True

        SAFServFunctions.ParamsValue(params, "Raieõigus") = Raieõigus
        SAFServFunctions.ParamsValue(params, "Raieõigus", "mustexist") = True
        SAFServFunctions.ParamsValue(params, "Raieõigus", "SelectOnly") = True

        ' The chosen codes are looked up again in the same category record set to get the IDs that
        ' the four queries filter on; Cancel ends the run without a file.
        If mCallback.InputBox(1, params, SAFMsgBoxStyle.OKCancel, "") Then
            GRART.Find("Code='" & SAFServFunctions.ParamsValue(params, "Metsamaterjal") & "'", 0)

            MaterjalID = GRART.Field("ID")


            GRART.Find("Code='" & SAFServFunctions.ParamsValue(params, "Raieõigus") & "'", 0)
            RaieID = GRART.Field("ID")
        Else
            GoTo ExportError
        End If

        i = 1

        ' Sales invoices (SDINVOICE) linked to the current object whose rows carry an article of
        ' the first chosen category. Amount and tax are taken in the reference currency when
        ' currencymode is 'r' and in base currency otherwise. Rikk prefers TAXOFFICECODE, then
        ' Country, then 'EE': codes '' and 'LV' give 'LV', and both empty give 'EE'. The GROUP BY
        ' repeats each non-summed select expression, which SQL requires when Quantity is summed.
        MMMSql = "select G.Dealdate as Dealdate,V.Sourcedocno as Sourcedocno,C.Code as Code,c.regno as regno, sum(R.Quantity) as Quantity,case when o.currencymode='r' then G.TotalAmountref else g.totalamountbase end as Amount, " _
              & "case when G.CompanyName='' then C.Name else G.CompanyName end as CompanyName, " _
              & "case when case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end='' then 'EE' else " _
              & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end end as Rikk, " _
              & "case when o.currencymode='r' then X.TaxAmountRef else x.taxamountbase end as KM, " _
              & "'MMM' as Tyyp from vpimadeoutdoc V inner join vpinvoicesmadeout o on o.id=v.idvpinvoicesmadeout inner join GRCompany C " _
              & "on C.ID=V.IDGRCOMPANY inner join SDINVOICE G on G.ID=V.IDGDOCUMENT " _
              & "inner join SDINVOICEROW R on R.IDSDINVOICE=G.ID " _
              & "inner join GRCURRENCY CUR on CUR.ID=G.IDGRCURRENCY " _
              & "inner join GDTAX X on X.IDGDOCUMENT=G.ID " _
              & "inner join GRARTICLECATREL GRC on GRC.IDGRARTICLE=R.IDGRARTICLE " _
              & "inner join GRARTICLECAT GRCat on GRCat.ID=GRC.IDGRARTICLECAT " _
              & "Where grcat.id=" & MaterjalID & " and  v.idvpinvoicesmadeout = " & SAFObject.field("ID") _
              & " group by c.regno,G.Dealdate,V.SourceDocNo,C.Code,case when o.currencymode='r' then G.TotalAmountref else g.totalamountbase end, " _
              & "case when G.CompanyName='' then C.Name else G.CompanyName end, case when " _
              & "case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end='' then 'EE' else " _
              & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end end,case when o.currencymode='r' then X.TaxAmountRef else x.taxamountbase end"

        Dim ROMSql As String
        ' This is the same query as MMMSql, but for the cutting-right category, feeding the ROM
        ' section. The cast lets the explanation take part in GROUP BY and cuts it at 4000
        ' characters.
        ROMSql = "select G.Dealdate as Dealdate,V.Sourcedocno as Sourcedocno,C.Code as Code,c.regno as regno, sum(R.Quantity) as Quantity,case when o.currencymode='r' then G.TotalAmountref else g.totalamountbase end as Amount, " _
              & "case when G.CompanyName='' then C.Name else G.CompanyName end as CompanyName, " _
              & "case when case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end='' then 'EE' else " _
              & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end end as Rikk, " _
              & "case when o.currencymode='r' then X.TaxAmountRef else x.taxamountbase end as KM, cast(g.explanation as nvarchar(4000)) as metsateatis, " _
              & "'MMM' as Tyyp from vpimadeoutdoc V inner join vpinvoicesmadeout o on o.id=v.idvpinvoicesmadeout inner join GRCompany C " _
              & "on C.ID=V.IDGRCOMPANY inner join SDINVOICE G on G.ID=V.IDGDOCUMENT " _
              & "inner join SDINVOICEROW R on R.IDSDINVOICE=G.ID " _
              & "inner join GRCURRENCY CUR on CUR.ID=G.IDGRCURRENCY " _
              & "inner join GDTAX X on X.IDGDOCUMENT=G.ID " _
              & "inner join GRARTICLECATREL GRC on GRC.IDGRARTICLE=R.IDGRARTICLE " _
              & "inner join GRARTICLECAT GRCat on GRCat.ID=GRC.IDGRARTICLECAT " _
              & "Where grcat.id=" & RaieID & " and  v.idvpinvoicesmadeout = " & SAFObject.field("ID") _
              & " group by c.regno,G.Dealdate,V.SourceDocNo,C.Code,case when o.currencymode='r' then G.TotalAmountref else g.totalamountbase end, " _
              & "case when G.CompanyName='' then C.Name else G.CompanyName end, case when " _
              & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end='' then 'EE' else " _
              & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end end,case when o.currencymode='r' then X.TaxAmountRef else x.taxamountbase end, cast(g.explanation as nvarchar(4000))"

        Dim MMOSql As String
        ' This is the purchase-invoice counterpart of MMMSql, for the MMO section.
        MMOSql = "select G.Dealdate as Dealdate,V.Sourcedocno as Sourcedocno,C.Code as Code,c.regno, sum(R.Quantity) as Quantity,case when o.currencymode='r' then G.TotalAmountref else g.totalamountbase end as Amount, " _
            & "case when G.CompanyName='' then C.Name else G.CompanyName end as CompanyName, " _
            & "case when case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end='' then 'EE' else " _
            & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end end as Rikk, " _
            & "case when o.currencymode='r' then X.TaxAmountRef else x.taxamountbase end as KM, " _
            & "'MMO' as Tyyp from vpimadeoutdoc V inner join vpinvoicesmadeout o on o.id=v.idvpinvoicesmadeout inner join GRCompany C " _
            & "on C.ID=V.IDGRCOMPANY inner join PDINVOICE G on G.ID=V.IDGDOCUMENT " _
            & "inner join PDINVOICEROW R on R.IDPDINVOICE=G.ID " _
            & "inner join GRCURRENCY CUR on CUR.ID=G.IDGRCURRENCY " _
            & "inner join GDTAX X on X.IDGDOCUMENT=G.ID " _
            & "inner join GRARTICLECATREL GRC on GRC.IDGRARTICLE=R.IDGRARTICLE " _
            & "inner join GRARTICLECAT GRCat on GRCat.ID=GRC.IDGRARTICLECAT " _
            & "Where grcat.id=" & MaterjalID & " and  v.idvpinvoicesmadeout = " & SAFObject.field("ID") _
            & " group by c.regno,G.Dealdate,V.SourceDocNo,C.Code,case when o.currencymode='r' then G.TotalAmountref else g.totalamountbase end, " _
            & "case when G.CompanyName='' then C.Name else G.CompanyName end, case when " _
            & "case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end='' then 'EE' else " _
              & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end end,case when o.currencymode='r' then X.TaxAmountRef else x.taxamountbase end"

        Dim ROOSql As String
        ' This is the purchase-invoice counterpart of ROMSql, for the ROO section.
        ROOSql = "select G.Dealdate as Dealdate,V.Sourcedocno as Sourcedocno,C.Code as Code,c.regno, sum(R.Quantity) as Quantity,case when o.currencymode='r' then G.TotalAmountref else g.totalamountbase end as Amount, " _
            & "case when G.CompanyName='' then C.Name else G.CompanyName end as CompanyName, " _
            & "case when case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end='' then 'EE' else " _
              & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end end as Rikk, " _
              & "case when o.currencymode='r' then X.TaxAmountRef else x.taxamountbase end as KM, cast(g.explanation as nvarchar(4000)) as metsateatis, " _
            & "'MMO' as Tyyp from vpimadeoutdoc V inner join vpinvoicesmadeout o on o.id=v.idvpinvoicesmadeout inner join GRCompany C " _
              & "on C.ID=V.IDGRCOMPANY inner join PDINVOICE G on G.ID=V.IDGDOCUMENT " _
              & "inner join PDINVOICEROW R on R.IDPDINVOICE=G.ID " _
              & "inner join GRCURRENCY CUR on CUR.ID=G.IDGRCURRENCY " _
              & "inner join GDTAX X on X.IDGDOCUMENT=G.ID " _
              & "inner join GRARTICLECATREL GRC on GRC.IDGRARTICLE=R.IDGRARTICLE " _
              & "inner join GRARTICLECAT GRCat on GRCat.ID=GRC.IDGRARTICLECAT " _
              & "Where grcat.id=" & RaieID & " and  v.idvpinvoicesmadeout = " & SAFObject.field("ID") _
            & " group by c.regno,G.Dealdate,V.SourceDocNo,C.Code,case when o.currencymode='r' then G.TotalAmountref else g.totalamountbase end, " _
              & "case when G.CompanyName='' then C.Name else G.CompanyName end,  case when " _
              & "case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end='' then 'EE' else " _
              & " case when C.TAXOFFICECODE<>'' then C.TAXOFFICECODE else C.Country end end,case when o.currencymode='r' then X.TaxAmountRef else x.taxamountbase end, cast(g.explanation as nvarchar(4000))"

        ' All four sets are opened before any output so their combined row count can size the
        ' progress display; these calls still run under Resume Next.
        MMMQ = SAFObject.SAFConnect.Parent.InitObject(MMMSql, "", "", "", SAFRecordSetType.SAFRecordSetPermanent)
        MMOQ = SAFObject.SAFConnect.Parent.InitObject(MMOSql, "", "", "", SAFRecordSetType.SAFRecordSetPermanent)
        ROMQ = SAFObject.SAFConnect.Parent.InitObject(ROMSql, "", "", "", SAFRecordSetType.SAFRecordSetPermanent)
        ROOQ = SAFObject.SAFConnect.Parent.InitObject(ROOSql, "", "", "", SAFRecordSetType.SAFRecordSetPermanent)

        ' Example: 2+1+0+0 rows gives Count 3, StepPercent 25 and a record count of 4 sent to the
        ' host; the extra step is the increment sent right after it, and the rows then report 50,
        ' 75 and 100 %.
        Count = MMOQ.Count + MMMQ.Count + ROOQ.Count + ROMQ.Count
        ' From here a runtime error jumps to the handler. Any On Error statement also clears Err,
        ' so failures skipped above are not logged.
        On Error GoTo EndWithErrors

        ' A non-zero Count converts to True; with no rows at all the user is told that nothing
        ' exists and no file is written.
        If Count Then
            StepPercent = 100 / (Count + 1)
            JRK = 2
        Else
            mCallback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.msg_DontExist), SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            GoTo ExportError
        End If

        ' Either notification returning False is taken as cancel.
        If Not mCallback.Notify(1, enuSAFNotifies.cnotRecordCount, "", Count + 1) Then
            GoTo ExportError
        End If

        If Not mCallback.Notify(1, enuSAFNotifies.cnotDCIncrementNotify, "", 1) Then
            GoTo ExportError
        End If

        ' The owner company of the current user supplies the declarant code and the comment text
        ' of the header.
        SAFCompanyID = SAFObject.SAFConnect.GetOption(SAFObject.SAFConnect.UserID, "Owner", "GRCompany", "", False)

        Company = SAFObject.SAFConnect.Parent.InitObject("SELECT Code,Name,REGNO from GRCOMPANY WHERE ID=" & SAFCompanyID, "", "", "", SAFRecordSetType.SAFRecordSetPermanent)

        ' The header starts with three fixed characters before the XML declaration; the whole
        ' document is kept in FileText and written only at the end.
        FileText = Chr(239) & Chr(187) & Chr(191) & "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>" & vbCrLf

        FileText = FileText & "<Deklaratsioon xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & ">" & vbCrLf

        ' Year and quarter both come from the object's DOCENDDATE.
        FileText = FileText & "<Aasta>" & Year(SAFObject.field("DOCENDDATE")) & "</Aasta>" & vbCrLf

        ' Example: an end date in May matches Case 4, 5, 6 and gives quarter 2.
        Select Case Month(SAFObject.field("DOCENDDATE"))

            Case 1, 2, 3
                Kvartal = "1"
            Case 4, 5, 6
                Kvartal = "2"
            Case 7, 8, 9
                Kvartal = "3"
            Case 10, 11, 12
                Kvartal = "4"
        End Select

        FileText = FileText & "<Kvartal>" & Kvartal & "</Kvartal>" & vbCrLf

        FileText = FileText & "<Deklarandi_kood>" & Company.field("REGNO") & "</Deklarandi_kood>" & vbCrLf
        FileText = FileText & "<Kommentaar>" & ASCII2UTF8(CStr(Company.field("Name"))) & "</Kommentaar>" & vbCrLf

        ' This first pass over all four sets only collects a message for each row whose partner
        ' has no registry code, so the user can decide before anything is written.
        With MMMQ
            .FirstRec()
            While Not .EOF
                If .field("regno") = "" Then
                    ErrFileStr = ErrFileStr & vbCrLf & UIStrings.SStr(22, .field("CompanyName"))
                End If
                .NextRec()
            End While
        End With

        With MMOQ
            .FirstRec()
            While Not .EOF
                If .field("regno") = "" Then
                    ErrFileStr = ErrFileStr & vbCrLf & UIStrings.SStr(22, .field("CompanyName"))
                End If
                .NextRec()
            End While
        End With

        With ROOQ
            .FirstRec()
            While Not .EOF
                If .field("regno") = "" Then
                    ErrFileStr = ErrFileStr & vbCrLf & UIStrings.SStr(22, .field("CompanyName"))
                End If
                .NextRec()
            End While
        End With

        With ROMQ
            .FirstRec()
            While Not .EOF
                If .field("regno") = "" Then
                    ErrFileStr = ErrFileStr & vbCrLf & UIStrings.SStr(22, .field("CompanyName"))
                End If
                .NextRec()
            End While
        End With

        ' No ends the run, and ExportError then logs the list to the .err file and shows it; Yes
        ' continues but leaves those rows out of the XML.
        If ErrFileStr <> "" Then
            If mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_Warning) & vbCrLf & ErrFileStr, SAFMsgBoxStyle.MsgBoxYesNo Or SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0) = SAFMsgBoxResult.No Then
                GoTo ExportError
            Else
                WarningAccepted = True
            End If
        End If

        'MMM
        With MMMQ
            .FirstRec()
            ' The section's start and end tags are written even when the set is empty, giving an
            ' empty MMM element.
            FileText = FileText & "<MMM>" & vbCrLf
            While Not .EOF

                ' With an empty regno this is reached only when WarningAccepted is True, because a
                ' refusal already ended the run; a skipped row still advances the progress at the
                ' label.
                If .field("regno") = "" And WarningAccepted Then GoTo JÄRGMINE

                FileText = FileText & "<MMMTehing>" & vbCrLf
                FileText = FileText & "<Ostja_kood>" & ASCII2UTF8(CStr(.field("regno"))) & "</Ostja_kood>" & vbCrLf
                FileText = FileText & "<Ostja_nimi>" & ASCII2UTF8(CStr(.field("CompanyName"))) & "</Ostja_nimi>" & vbCrLf
                ' Only the first two characters of Rikk are kept, so 'EST' becomes 'ES'.
                FileText = FileText & "<Ostja_rikk>" & Left(.field("rikk"), 2) & "</Ostja_rikk>" & vbCrLf
                FileText = FileText & "<tehingu_kuupaev>" & VB6Helper.VB6Helper.Vb6Format(.field("dealdate"), "YYYY-MM-DD") & "</tehingu_kuupaev>" & vbCrLf
                FileText = FileText & "<tehingu_dokumendi_nr>" & ASCII2UTF8(CStr(.field("sourcedocno"))) & "</tehingu_dokumendi_nr>" & vbCrLf
                ' CInt rounds half to even (2.5 gives 2, 3.5 gives 4) and raises an overflow
                ' outside the Int32 range. Before the first row reaches a progress label, such an
                ' error goes to the handler; after that, Resume Next drops just that line.
                FileText = FileText & "<kogus>" & CStr(CInt(.field("quantity"))) & "</kogus>" & vbCrLf
                FileText = FileText & "<kogu_maksumus>" & CStr(CInt(.field("Amount"))) & "</kogu_maksumus>" & vbCrLf
                FileText = FileText & "<kaibemaks>" & CStr(CInt(.field("KM"))) & "</kaibemaks>" & vbCrLf
                FileText = FileText & "</MMMTehing>" & vbCrLf
                i = i + 1
JÄRGMINE:
                ' Once the first record reaches this label, Resume Next stays in force for the
                ' rest of the sections. Until the write below, a failing statement is skipped
                ' instead of jumping to EndWithErrors.
                On Error Resume Next
                JRK = JRK + 1
                ' JRK starts at 2 and is incremented before this call, so the first record reports
                ' StepPercent * 2. Skipped rows still advance the progress, so it ends at 100 %.
                If Not mCallback.Notify(123, enuSAFNotifies.cnotDCIncrementNotify, UIStrings.SStr(UIStrings.safStrings.msg_Export) & VB6Helper.VB6Helper.Vb6Format(StepPercent * (JRK - 1), "###") & " %", Nothing) Then
                    GoTo ExportError
                End If
                .NextRec()
            End While
            FileText = FileText & "</MMM>" & vbCrLf
        End With

        'MMO
        With MMOQ
            .FirstRec()
            FileText = FileText & "<MMO>" & vbCrLf
            While Not .EOF

                If .field("regno") = "" And WarningAccepted Then GoTo JÄRGMINE3

                ' Purchase rows name the seller (myyja) instead of the buyer and carry no country
                ' element.
                FileText = FileText & "<MMOTehing>" & vbCrLf
                FileText = FileText & "<myyja_kood>" & ASCII2UTF8(CStr(.field("regno"))) & "</myyja_kood>" & vbCrLf
                FileText = FileText & "<myyja_nimi>" & ASCII2UTF8(CStr(.field("CompanyName"))) & "</myyja_nimi>" & vbCrLf
                FileText = FileText & "<tehingu_kuupaev>" & VB6Helper.VB6Helper.Vb6Format(.field("dealdate"), "YYYY-MM-DD") & "</tehingu_kuupaev>" & vbCrLf
                FileText = FileText & "<tehingu_dokumendi_nr>" & ASCII2UTF8(CStr(.field("sourcedocno"))) & "</tehingu_dokumendi_nr>" & vbCrLf
                FileText = FileText & "<kogus>" & CStr(CInt(.field("quantity"))) & "</kogus>" & vbCrLf
                FileText = FileText & "<kogu_maksumus>" & CStr(CInt(.field("Amount"))) & "</kogu_maksumus>" & vbCrLf
                FileText = FileText & "<kaibemaks>" & CStr(CInt(.field("KM"))) & "</kaibemaks>" & vbCrLf
                FileText = FileText & "</MMOTehing>" & vbCrLf
                i = i + 1
JÄRGMINE3:
                On Error Resume Next
                JRK = JRK + 1
                If Not mCallback.Notify(123, enuSAFNotifies.cnotDCIncrementNotify, UIStrings.SStr(UIStrings.safStrings.msg_Export) & VB6Helper.VB6Helper.Vb6Format(StepPercent * (JRK - 1), "###") & " %", Nothing) Then
                    GoTo ExportError
                End If
                .NextRec()
            End While
            FileText = FileText & "</MMO>" & vbCrLf
        End With

        'ROM
        With ROMQ
            .FirstRec()
            FileText = FileText & "<ROM>" & vbCrLf
            While Not .EOF

                If .field("regno") = "" And WarningAccepted Then GoTo JÄRGMINE2

                FileText = FileText & "<ROMTehing>" & vbCrLf
                FileText = FileText & "<Ostja_kood>" & ASCII2UTF8(CStr(.field("regno"))) & "</Ostja_kood>" & vbCrLf
                FileText = FileText & "<Ostja_nimi>" & ASCII2UTF8(CStr(.field("CompanyName"))) & "</Ostja_nimi>" & vbCrLf
                FileText = FileText & "<tehingu_kuupaev>" & VB6Helper.VB6Helper.Vb6Format(.field("dealdate"), "YYYY-MM-DD") & "</tehingu_kuupaev>" & vbCrLf
                FileText = FileText & "<tehingu_dokumendi_nr>" & ASCII2UTF8(CStr(.field("sourcedocno"))) & "</tehingu_dokumendi_nr>" & vbCrLf
                FileText = FileText & "<kogus>" & CStr(CInt(.field("quantity"))) & "</kogus>" & vbCrLf
                FileText = FileText & "<kogu_maksumus>" & CStr(CInt(.field("Amount"))) & "</kogu_maksumus>" & vbCrLf
                FileText = FileText & "<kaibemaks>" & CStr(CInt(.field("KM"))) & "</kaibemaks>" & vbCrLf
                ' An explanation that IsNumeric accepts is written escaped, and any other value,
                ' including an empty one, becomes 0; '12345' is kept, while 'see contract' gives
                ' 0.
                If IsNumeric(.field("metsateatis")) Then
                    FileText = FileText & "<metsateatis>" & ASCII2UTF8(CStr(.field("metsateatis"))) & "</metsateatis>" & vbCrLf
                Else
                    FileText = FileText & "<metsateatis>" & "0" & "</metsateatis>" & vbCrLf
                End If
                FileText = FileText & "</ROMTehing>" & vbCrLf
                i = i + 1
JÄRGMINE2:
                On Error Resume Next
                JRK = JRK + 1
                If Not mCallback.Notify(123, enuSAFNotifies.cnotDCIncrementNotify, UIStrings.SStr(UIStrings.safStrings.msg_Export) & VB6Helper.VB6Helper.Vb6Format(StepPercent * (JRK - 1), "###") & " %", Nothing) Then
                    GoTo ExportError
                End If
                .NextRec()
            End While
            FileText = FileText & "</ROM>" & vbCrLf
        End With

        'ROO
        With ROOQ
            .FirstRec()
            FileText = FileText & "<ROO>" & vbCrLf
            While Not .EOF

                If .field("regno") = "" And WarningAccepted Then GoTo JÄRGMINE1

                FileText = FileText & "<ROOTehing>" & vbCrLf
                FileText = FileText & "<myyja_kood>" & ASCII2UTF8(CStr(.field("regno"))) & "</myyja_kood>" & vbCrLf
                FileText = FileText & "<myyja_nimi>" & ASCII2UTF8(CStr(.field("CompanyName"))) & "</myyja_nimi>" & vbCrLf
                FileText = FileText & "<tehingu_kuupaev>" & VB6Helper.VB6Helper.Vb6Format(.field("dealdate"), "YYYY-MM-DD") & "</tehingu_kuupaev>" & vbCrLf
                FileText = FileText & "<tehingu_dokumendi_nr>" & ASCII2UTF8(CStr(.field("sourcedocno"))) & "</tehingu_dokumendi_nr>" & vbCrLf
                FileText = FileText & "<kogus>" & CStr(CInt(.field("quantity"))) & "</kogus>" & vbCrLf
                FileText = FileText & "<kogu_maksumus>" & CStr(CInt(.field("Amount"))) & "</kogu_maksumus>" & vbCrLf
                FileText = FileText & "<kaibemaks>" & CStr(CInt(.field("KM"))) & "</kaibemaks>" & vbCrLf
                If IsNumeric(.field("metsateatis")) Then
                    FileText = FileText & "<metsateatis>" & ASCII2UTF8(CStr(.field("metsateatis"))) & "</metsateatis>" & vbCrLf
                Else
                    FileText = FileText & "<metsateatis>" & "0" & "</metsateatis>" & vbCrLf
                End If
                FileText = FileText & "</ROOTehing>" & vbCrLf
                i = i + 1
JÄRGMINE1:
                On Error Resume Next
                JRK = JRK + 1
                If Not mCallback.Notify(123, enuSAFNotifies.cnotDCIncrementNotify, UIStrings.SStr(UIStrings.safStrings.msg_Export) & VB6Helper.VB6Helper.Vb6Format(StepPercent * (JRK - 1), "###") & " %", Nothing) Then
                    GoTo ExportError
                End If
                .NextRec()
            End While
            FileText = FileText & "</ROO>" & vbCrLf
            ' The root element closes after the last section, so the sections always appear in the
            ' order MMM, MMO, ROM, ROO.
            FileText = FileText & "</Deklaratsioon>" & vbCrLf
        End With

        ' WriterOpen is True while the writer is open, so the handler at EndWithErrors closes it if
        ' the write fails. The write is flushed so that a failure jumps there before success is shown.
        On Error GoTo EndWithErrors
        If FileText <> "" AndAlso (ErrFileStr = "" Or WarningAccepted) Then
            ' False replaces any existing file instead of appending; WriteLine adds one more line
            ' break after the closing root tag.
            StreamW = New System.IO.StreamWriter(me_FileName, False, System.Text.Encoding.Default)
            WriterOpen = True
            StreamW.WriteLine(FileText)
            StreamW.Flush()
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), SAFMsgBoxStyle.MsgBoxInformation, "", "", 0)
        End If

' Reached from every cancel and refusal and after a successful write. It closes the writer and,
' whenever a partner lacked a registry code, appends that list to the .err file, even after a
' successful export.
ExportError:
        On Error Resume Next

        If Not StreamW Is Nothing Then
            StreamW.Close()
        End If

        WriterOpen = False

        If Trim(ErrFileStr) <> "" Then
            ' True appends, so each run adds its own block, stamped with the current date and
            ' time, to the same log.
            StreamW = New System.IO.StreamWriter(FileName & ".err", True)
            StreamW.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & ErrFileStr)
            StreamW.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, 1, " ", Nothing)
                mCallback.Notify(124, 0, "", Nothing)
                ' The message form is disposed once its modal dialog closes.
                Dim m_ImpMessages As New frmImpMessagesBase()
                m_ImpMessages.Messages = ErrFileStr
                m_ImpMessages.ShowDialog()
                m_ImpMessages.Dispose()
                m_ImpMessages = Nothing
            End If
        End If

        ' A normal pass clears _err here, so the check below logs only when Err is still set.
        _err = ""
EndWithErrors:
        If Err.Number <> 0 Then
            ' The description is copied because Resume and the On Error statement below both clear
            ' Err.
            _err = Err.Description
            ' Resume ends the active handler. Until then a failure below, such as a log that
            ' cannot be written, would escape Resume Next and reach the caller.
            Resume LogError
        End If
LogError:
        On Error Resume Next
        ' Closes a writer left open by a failed XML write, since StreamW is reassigned to the log
        ' writer just below.
        If WriterOpen Then
            StreamW.Close()
            WriterOpen = False
        End If
        If _err <> "" Then
            StreamW = New System.IO.StreamWriter(FileName & ".err", True)
            ' Besides the saved description, Err.Description here can only hold a failure that
            ' occurred after the Resume Next above.
            StreamW.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & _err & vbCrLf & Err.Description)
            StreamW.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, 1, " ", Nothing)
                mCallback.MsgBox(124, _err & vbCrLf & Err.Description, SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
        End If
        Err.Clear()
    End Function


    ''' <summary>
    ''' Sets the FileMask the host offers and returns True; a Nothing object returns False and
    ''' changes nothing. The Select has only Case Else, so every SAFType gets the same mask, and
    ''' LangPart stays empty in both substitution slots.
    ''' </summary>
    Private Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean _
    Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        Dim LangPart As String
        LangPart = ""
        me_SAFObject = SAFObject
        If me_SAFObject Is Nothing Then
            Exit Function
        End If

        Select Case me_SAFObject.SAFType

            Case Else
                SAFServFunctions.ParamsValue(me_Properties, "FileMask") = UIStrings.SStr(1, LangPart, LangPart) '--Metsateatis XML (*.xml)|*.XML
                SetOptions = True
        End Select

        me_SAFObject = Nothing
    End Function

    ''' <summary>
    ''' Fills the default parameters through Class_Initialize, so Properties already holds values
    ''' before SetOptions runs.
    ''' </summary>
    Public Sub New()
        Class_Initialize()
    End Sub

    Private Sub Class_Initialize()
        me_Properties = VB6Helper.VB6Helper.CreateParams()
        SAFServFunctions.ParamsValue(me_Properties, "FileMask") = UIStrings.SStr(1, "", "") '--Metsateatis XML (*.xml)|*.XML
        SAFServFunctions.ParamsValue(me_Properties, "Mode") = "Normal"
        SAFServFunctions.ParamsValue(me_Properties, "ErrResponse") = "Ask"
    End Sub

    Private Sub Class_Terminate()
        me_Properties = Nothing
        me_SAFObject = Nothing
    End Sub

    Private Sub InitTempFile()
        ' Only records the system temporary folder path; no file is created here.
        TempPath = System.IO.Path.GetTempPath()
    End Sub

    ''' <summary>
    ''' Builds tmpFilter from the selection. An array {5, 7} gives 'ID IN (5,7)' after Mid drops the
    ''' leading comma, the number 12 gives 'ID=12', and any other value is used as the filter text.
    ''' Nothing falls back to me_SAFObject.Filter, and an empty array gives 'ID IN ()'.
    ''' </summary>
    Private Sub SetFilter()
        Dim I As Integer
        Dim IDList As String
        IDList = ""

        If Not IsNothing(me_Selection) Then
            If IsArray(me_Selection) Then
                For I = LBound(me_Selection, 1) To UBound(me_Selection, 1)
                    IDList = IDList & "," & me_Selection(I)
                Next
                tmpFilter = "ID IN (" & Mid(IDList, 2) & ")"
            Else
                If IsNumeric(me_Selection) Then
                    tmpFilter = "ID=" & me_Selection
                Else
                    tmpFilter = CStr(me_Selection)
                End If
            End If
        Else
            tmpFilter = me_SAFObject.Filter
        End If
    End Sub

    ''' <summary>
    ''' Appends .xml only to a name that contains a backslash and lacks the extension in any letter
    ''' case: 'C:\out\report' becomes 'C:\out\report.xml', while 'report' and 'C:\a.XmL' stay as
    ''' they are.
    ''' </summary>
    Private Sub SetFileName()

        If Trim(me_FileName) <> "" Then
            If InStr(me_FileName, "\", CompareMethod.Text) > 0 Then
                If UCase(Right(me_FileName, 4)) <> ".XML" Then
                    me_FileName = me_FileName & ".xml"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Swaps each listed single character for a two-character sequence, then escapes the five XML
    ''' special characters so the value can sit inside element text; Text is read but not changed
    ''' despite ByRef.
    ''' </summary>
    Private Function ASCII2UTF8(ByRef Text As String) As String

        '--Check formats: &, <, >
        On Error Resume Next

        ASCII2UTF8 = Text
        ' CompareMethod.Binary keeps these swaps case-sensitive; under Option Compare Text, the
        ' upper-case search would also match the lower-case letter and give it the wrong sequence.
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(196), (Chr(195) & Chr(132)), 1, -1, CompareMethod.Binary) '"Ä"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(228), (Chr(195) & Chr(164)), 1, -1, CompareMethod.Binary) '"ä"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(220), (Chr(195) & Chr(156)), 1, -1, CompareMethod.Binary) '"Ü"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(252), (Chr(195) & Chr(188)), 1, -1, CompareMethod.Binary) '"ü"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(213), (Chr(195) & Chr(149)), 1, -1, CompareMethod.Binary) '"Õ"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(245), (Chr(195) & Chr(181)), 1, -1, CompareMethod.Binary) '"õ"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(214), (Chr(195) & Chr(150)), 1, -1, CompareMethod.Binary) '"Ö"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(246), (Chr(195) & Chr(182)), 1, -1, CompareMethod.Binary) '"ö"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(222), (Chr(197) & Chr(189)), 1, -1, CompareMethod.Binary) '"Ž"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(254), (Chr(197) & Chr(190)), 1, -1, CompareMethod.Binary) '"ž"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(208), (Chr(197) & Chr(160)), 1, -1, CompareMethod.Binary) '"Š"
        ASCII2UTF8 = Replace(ASCII2UTF8, Chr(240), (Chr(197) & Chr(161)), 1, -1, CompareMethod.Binary) '"š"
        ' The character swaps must run before escaping, and "&" must be escaped first. Otherwise
        ' the "&" in the entities added below would be escaped again, for example "<" would become
        ' "&amp;lt;".
        ASCII2UTF8 = Replace(ASCII2UTF8, "&", "&amp;")
        ASCII2UTF8 = Replace(ASCII2UTF8, "<", "&lt;")
        ASCII2UTF8 = Replace(ASCII2UTF8, ">", "&gt;")
        ASCII2UTF8 = Replace(ASCII2UTF8, """", "&quot;")
        ASCII2UTF8 = Replace(ASCII2UTF8, "'", "&apos;")
    End Function

    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData

    End Function

    Public ReadOnly Property ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get

        End Get
    End Property

    ''' <summary>
    ''' The host reads FileMask from this set; assigning a new set discards the defaults made in
    ''' Class_Initialize.
    ''' </summary>
    Private Property Properties As ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Return me_Properties
        End Get
        Set(ByVal vNewValue As ISAFParams)
            me_Properties = vNewValue
        End Set
    End Property

    Public Property IsNETPlugin As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Mode

End Class
