' Turns a device function tree into the function-menu XML of a DTM. BuildFunctions takes the tree
' from the data model, merges in document items, works out status flags for each invocable
' function, applies the registered filters, and caches one CRTFunctionInfo per tree id. CreateXML
' then cuts templates out of the "DTMFuncs" form and fills them recursively through
' BuildFunctionGroup and BuildFunctionItemXml, gathering items of a standard application into
' their own groups. Filters, the filter delegate and AlwaysEnableDefaultFunction must be set
' before BuildFunctions runs, and BuildFunctions must run before CreateXML. Between calls the
' class keeps the cache, the root group, the templates and the FDT 1.2.1 flag.
Imports System.Xml

Imports MIDETRA.DTM.FDT.Channels

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTDtmFunctions

#Region "Nested data types"

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRTFunctionInfo

        ''' <summary>
        ''' Every property starts at its field default. The setters are Protected Friend, so outside
        ''' callers can only read them; ApplyFunctionFilters fills them.
        ''' </summary>
        Public Sub New()
        End Sub

        Private _Name As String = String.Empty
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Protected Friend Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Stays -1 until ApplyFunctionFilters copies in the item's non-negative TreeId, which is
        ''' also the cache key in m_Functions.
        ''' </summary>
        Private _FunctionId As Integer = -1
        Public Property FunctionId() As Integer
            Get
                Return _FunctionId
            End Get
            Protected Friend Set(ByVal value As Integer)
                _FunctionId = value
            End Set
        End Property

        Private _ApplicationId As CRTFunctionCall.RTFdtApplicationId = CRTFunctionCall.RTFdtApplicationId.faiNone
        Public Property ApplicationId() As CRTFunctionCall.RTFdtApplicationId
            Get
                Return _ApplicationId
            End Get
            Protected Friend Set(ByVal value As CRTFunctionCall.RTFdtApplicationId)
                _ApplicationId = value
            End Set
        End Property

        Private _Printable As Boolean = False
        Public Property Printable() As Boolean
            Get
                Return _Printable
            End Get
            Protected Friend Set(ByVal value As Boolean)
                _Printable = value
            End Set
        End Property

        ''' <summary>
        ''' ApplyFunctionFilters sets this equal to HasGui, so a function is resizable exactly when
        ''' it has a GUI.
        ''' </summary>
        Private _Resizable As Boolean = False
        Public Property Resizable() As Boolean
            Get
                Return _Resizable
            End Get
            Protected Friend Set(ByVal value As Boolean)
                _Resizable = value
            End Set
        End Property

        Private _HasGui As Boolean = False
        Public Property HasGui() As Boolean
            Get
                Return _HasGui
            End Get
            Protected Friend Set(ByVal value As Boolean)
                _HasGui = value
            End Set
        End Property

        ''' <summary>
        ''' Bit set of RTFunctionStatusFlags. BuildFunctionItemXml splits it into the FuncToggle,
        ''' FuncChecked, FuncEnabled, FuncHidden and FuncSeparator template values.
        ''' </summary>
        Private _StatusFlags As RTFunctionStatusFlags = RTFunctionStatusFlags.fsfNone
        Public Property StatusFlags() As RTFunctionStatusFlags
            Get
                Return _StatusFlags
            End Get
            Protected Friend Set(ByVal value As RTFunctionStatusFlags)
                _StatusFlags = value
            End Set
        End Property

        ''' <summary>
        ''' Name of the group that held the function when the cache was built. The root group's name
        ''' is empty.
        ''' </summary>
        Private _ParentName As String = String.Empty
        Public Property ParentName() As String
            Get
                Return _ParentName
            End Get
            Protected Friend Set(ByVal value As String)
                _ParentName = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A filter result for one function. When bRemove is set, the function leaves both the tree and
    ''' the cache. Otherwise nStatusFlags replaces the computed flags entirely rather than being
    ''' OR-ed into them, so a default filter leaves only fsfToggle (1).
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Class CRTFunctionFilter
        Public bRemove As Boolean = False
        Public nStatusFlags As RTFunctionStatusFlags = RTFunctionStatusFlags.fsfToggle
    End Class

    ''' <summary>
    ''' Flag values combine bitwise, for example fsfToggle Or fsfEnabled = 5, which is a visible,
    ''' enabled, toggle-able entry.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    <System.Flags()> _
    Public Enum RTFunctionStatusFlags As Integer
        fsfNone = 0
        fsfToggle = 1
        fsfChecked = 2
        fsfEnabled = 4
        fsfHidden = 8
        fsfSeparator = 16
    End Enum

    ''' <summary>
    ''' Called once for each cached invocable function during BuildFunctions, with the current
    ''' operation phase. Returning Nothing falls back to the filters registered with
    ''' SetFunctionFilter; any non-Nothing result takes precedence over them.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Delegate Function DEnumeratedFunctionFilter(ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase, ByVal aFunctionInfo As CRTDtmFunctions.CRTFunctionInfo) As CRTFunctionFilter

    ''' <summary>
    ''' Tells the builders where an item sits. Root skips detection of a whole standard group,
    ''' WithinFunctions allows it, and WithinStandardFunctions makes nested items use the plain
    ''' templates and stops further grouping.
    ''' </summary>
    Private Enum FunctionItemLocation
        Root
        WithinFunctions
        WithinStandardFunctions
    End Enum

#End Region

    ' Helpers:

    Private Shared ReadOnly StandardFunctionsAppIds As CRTFunctionCall.RTFdtApplicationId() = _
    {CRTFunctionCall.RTFdtApplicationId.faiOfflineParameterize, _
    CRTFunctionCall.RTFdtApplicationId.faiOnlineParameterize, _
    CRTFunctionCall.RTFdtApplicationId.faiDiagnosis, _
    CRTFunctionCall.RTFdtApplicationId.faiForce, _
    CRTFunctionCall.RTFdtApplicationId.faiObserve}

    ''' <summary>
    ''' Linear lookup in the fixed list of five standard application ids.
    ''' </summary>
    Private Shared Function IsStandardFunctionAppId(ByVal aAppId As CRTFunctionCall.RTFdtApplicationId) As Boolean
        Return (Array.IndexOf(StandardFunctionsAppIds, aAppId) >= 0)
    End Function

    ''' <summary>
    ''' Only CUIFunctionItem carries an application id that counts here. Every other item type, and
    ''' any UI item whose id is not in the standard list, yields faiNone.
    ''' </summary>
    Private Shared Function GetStandardFunctionAppId(ByVal aFuncItem As CRTDtmFunctionInfo.CFunctionItem) As CRTFunctionCall.RTFdtApplicationId
        If TypeOf aFuncItem Is CRTDtmFunctionInfo.CUIFunctionItem Then
            Dim lAppId As CRTFunctionCall.RTFdtApplicationId = DirectCast(aFuncItem, CRTDtmFunctionInfo.CUIFunctionItem).ApplicationId
            If IsStandardFunctionAppId(lAppId) Then
                Return lAppId
            End If
        End If
        Return CRTFunctionCall.RTFdtApplicationId.faiNone
    End Function

    ''' <summary>
    ''' True when the item's standard id compares above faiNone.
    ''' </summary>
    Private Shared Function IsStandardFunction(ByVal aFuncItem As CRTDtmFunctionInfo.CFunctionItem) As Boolean
        Return (GetStandardFunctionAppId(aFuncItem) > CRTFunctionCall.RTFdtApplicationId.faiNone)
    End Function

    ''' <summary>
    ''' Returns the shared standard id only when every item has the same one. For example,
    ''' [diagnosis, diagnosis] gives diagnosis, while [diagnosis, observe] or an empty group gives
    ''' faiNone.
    ''' </summary>
    Private Shared Function GetStandardFunctionGroupAppId(ByVal aFuncGroup As CRTDtmFunctionInfo.CFunctionGroup) As CRTFunctionCall.RTFdtApplicationId
        If aFuncGroup.Items.Length > 0 Then
            Dim lAppId As CRTFunctionCall.RTFdtApplicationId = GetStandardFunctionAppId(aFuncGroup.Items(0))
            If lAppId <> CRTFunctionCall.RTFdtApplicationId.faiNone Then
                Dim i As Integer
                For i = 1 To aFuncGroup.Items.Length - 1
                    If GetStandardFunctionAppId(aFuncGroup.Items(i)) <> lAppId Then
                        Return CRTFunctionCall.RTFdtApplicationId.faiNone
                    End If
                Next
                Return lAppId
            End If
        End If
        Return CRTFunctionCall.RTFdtApplicationId.faiNone
    End Function

    ''' <summary>
    ''' Matching ignores case through the invariant culture, and one leading dot is dropped, so
    ''' ".JPG" becomes "jpg" and maps to "image/jpeg". An unknown extension returns an empty string,
    ''' which GetActiveFunctionDocuments treats as "no mapping found".
    ''' </summary>
    Private Shared Function GetMimeTypeFromFileExtension(ByVal aExtension As String) As String
        aExtension = aExtension.ToLower(System.Globalization.CultureInfo.InvariantCulture)

        If aExtension.StartsWith(".") Then
            aExtension = aExtension.Substring(1)
        End If

        Select Case aExtension
            Case "jpg", "jpeg"
                Return "image/jpeg"
            Case "png"
                Return "image/png"
            Case "gif"
                Return "image/gif"
            Case "tiff"
                Return "image/tiff"
            Case "ico"
                Return "image/vnd.microsoft.icon"
            Case "bmp"
                Return "image/bmp"
            Case "wmf"
                Return "image/x-wmf"
            Case "emf"
                Return "image/x-emf"
            Case "txt", "log"
                Return "text/plain"
            Case "csv"
                Return "text/csv"
            Case "rtf"
                Return "text/rtf"
            Case "htm", "html"
                Return "text/html"
            Case "xml"
                Return "text/xml"
            Case "exe"
                Return "application/octet-stream"
            Case "doc", "dot"
                Return "application/msword"
            Case "docx"
                Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case "pdf"
                Return "application/pdf"
            Case Else
        End Select

        Return String.Empty
    End Function

    ' Build XML:

    Private Function BuildFunctionGroup( _
            ByVal aXmlHelpers As CRTXmlHelpers, _
            ByVal aFuncGroup As CRTDtmFunctionInfo.CFunctionGroup, _
            ByVal aLocation As FunctionItemLocation, _
            ByRef abIsHidden As Boolean) As String

        ' The plain group template is the default. It is replaced by the standard-group template
        ' only when the whole group turns out to belong to one standard application. The item list
        ' is a copy, so the merging below never reshapes aFuncGroup.Items.
        Dim sXml As String = m_tplFunctions
        Dim lItemsList As New ArrayList(aFuncGroup.Items)

        ' Detect standard function groups:
        Dim lStdFuncAppId As CRTFunctionCall.RTFdtApplicationId = CRTFunctionCall.RTFdtApplicationId.faiNone
        ' Inside a standard group, no further grouping is done. At Root, only the merging across
        ' items below applies, because lStdFuncAppId stays faiNone.
        If aLocation <> FunctionItemLocation.WithinStandardFunctions Then

            If aLocation = FunctionItemLocation.WithinFunctions Then
                lStdFuncAppId = GetStandardFunctionGroupAppId(aFuncGroup)
            End If

            If lStdFuncAppId <> CRTFunctionCall.RTFdtApplicationId.faiNone Then
                sXml = m_tplStdFunctions
            Else
                ' Detect standard function across multiple groups:
                Dim i As Integer = 0
                ' Gathers scattered items of the same standard application into a synthetic group
                ' placed at the first item's position. Example: [A(diagnosis), B(none),
                ' C(diagnosis), D(observe)] becomes [group{A,C}, B, D], named parent name + "." +
                ' encoded diagnosis id. D is left alone because a single match does not form a
                ' group.
                While i < lItemsList.Count
                    Dim lFuncItem As CRTDtmFunctionInfo.CFunctionItem = DirectCast(lItemsList(i), CRTDtmFunctionInfo.CFunctionItem)
                    Dim lAppId As CRTFunctionCall.RTFdtApplicationId = GetStandardFunctionAppId(lFuncItem)
                    If lAppId <> CRTFunctionCall.RTFdtApplicationId.faiNone Then
                        Dim lTempList As New ArrayList()
                        lTempList.Add(lFuncItem)
                        Dim j As Integer = i + 1
                        While j < lItemsList.Count
                            Dim lTempFuncItem As CRTDtmFunctionInfo.CFunctionItem = DirectCast(lItemsList(j), CRTDtmFunctionInfo.CFunctionItem)
                            If GetStandardFunctionAppId(lTempFuncItem) = lAppId Then
                                lTempList.Add(lTempFuncItem)
                                ' Matched later items are removed and j is not advanced, so the
                                ' element that slides into index j is examined next.
                                lItemsList.RemoveAt(j)
                            Else
                                j += 1
                            End If
                        End While
                        If lTempList.Count > 1 Then
                            Dim lStdFuncGroup As New CRTDtmFunctionInfo.CFunctionGroup
                            lStdFuncGroup.Label = String.Empty
                            lStdFuncGroup.Descriptor = String.Empty
                            lStdFuncGroup.Name = aFuncGroup.Name + "." + CRTFunctionCall.EncodeApplicationID(lAppId)
                            lStdFuncGroup.Items = DirectCast(lTempList.ToArray(GetType(CRTDtmFunctionInfo.CFunctionItem)), CRTDtmFunctionInfo.CFunctionItem())
                            lItemsList(i) = lStdFuncGroup
                        End If
                    End If
                    i += 1
                End While
            End If
        End If

        ' Apply group "properties":
        aXmlHelpers.ReplaceXMLFormTag(sXml, "StdFunctionsName", aFuncGroup.Name, True)
        ' Both name tags are replaced because sXml may hold either the standard or the plain group
        ' template, and only one of them contains each tag.
        aXmlHelpers.ReplaceXMLFormTag(sXml, "FunctionsName", aFuncGroup.Name, True)
        If lStdFuncAppId <> CRTFunctionCall.RTFdtApplicationId.faiNone Then
            aXmlHelpers.ReplaceXMLFormTag(sXml, "FunctionsAppId", CRTFunctionCall.EncodeApplicationID(lStdFuncAppId, m_bFdt121Behaviour), True)
        Else
            aXmlHelpers.ProcessXMLFormTagElementList(sXml, "FunctionsAppId", Nothing)
        End If
        aXmlHelpers.ReplaceXMLFormTag(sXml, "FunctionsLabel", aFuncGroup.Label, True)
        aXmlHelpers.ReplaceXMLFormTag(sXml, "FunctionsHelp", aFuncGroup.Descriptor, True)

        ' Starts as True and is AND-ed with each child, so the group counts as hidden only when
        ' every child is hidden. An empty group also counts as hidden.
        abIsHidden = True

        ' Build item list:
        Dim lItemLocation As FunctionItemLocation
        ' Children of a standard group, or of a group already inside one, render with the plain
        ' templates.
        If lStdFuncAppId <> CRTFunctionCall.RTFdtApplicationId.faiNone OrElse aLocation = FunctionItemLocation.WithinStandardFunctions Then
            lItemLocation = FunctionItemLocation.WithinStandardFunctions
        Else
            lItemLocation = FunctionItemLocation.WithinFunctions
        End If
        ' Sized from the list after merging. An empty list gives a zero-length array, and the
        ' joined content is then an empty string.
        Dim lNestedItems(lItemsList.Count - 1) As String
        For i As Integer = 0 To lNestedItems.Length - 1
            Dim lNestedItem As CRTDtmFunctionInfo.CFunctionItem = DirectCast(lItemsList(i), CRTDtmFunctionInfo.CFunctionItem)
            Dim bTmpIsHidden As Boolean = False
            lNestedItems(i) = Me.BuildFunctionItemXml(aXmlHelpers, lNestedItem, lItemLocation, bTmpIsHidden)
            abIsHidden = abIsHidden And bTmpIsHidden
        Next
        aXmlHelpers.ReplaceXMLFormTag(sXml, "FunctionsHidden", abIsHidden, True)
        aXmlHelpers.ReplaceXMLFormTag(sXml, "Functions", String.Join(String.Empty, lNestedItems), False)

        Return sXml
    End Function

    Private Function BuildFunctionItemXml( _
            ByVal aXmlHelpers As CRTXmlHelpers, _
            ByVal aFuncItem As CRTDtmFunctionInfo.CFunctionItem, _
            ByVal aLocation As FunctionItemLocation, _
            ByRef abIsHidden As Boolean) As String

        ' An item that produces no XML, such as an uncached function or an unknown type, reports
        ' itself as hidden, so it never makes its parent group visible.
        abIsHidden = True

        With aXmlHelpers
            If TypeOf aFuncItem Is CRTDtmFunctionInfo.CInvokeFunctionItem Then
                Dim lFuncItem As CRTDtmFunctionInfo.CInvokeFunctionItem = DirectCast(aFuncItem, CRTDtmFunctionInfo.CInvokeFunctionItem)
                ' Items that ApplyFunctionFilters skipped, because they had no name or a negative
                ' TreeId, or removed are not in the cache and render as nothing.
                Dim lFuncInfo As CRTFunctionInfo = Me.GetCachedFunctionInfo(lFuncItem.TreeId)
                If lFuncInfo Is Nothing Then
                    Return String.Empty
                End If

                Dim sXml As String = m_tplFunction
                ' A standard function outside a standard group gets its own standard wrapper
                ' template, while inside one it uses the plain template.
                If aLocation <> FunctionItemLocation.WithinStandardFunctions AndAlso IsStandardFunction(lFuncItem) Then
                    sXml = m_tplStdFunction
                End If

                .ReplaceXMLFormTag(sXml, "StdFuncName", lFuncInfo.Name, True)
                .ReplaceXMLFormTag(sXml, "FuncName", lFuncInfo.Name, True)
                .ReplaceXMLFormTag(sXml, "FuncLabel", lFuncItem.Label, True)
                .ReplaceXMLFormTag(sXml, "FuncHelp", lFuncItem.Descriptor, True)

                .ReplaceXMLFormTag(sXml, "FuncId", lFuncInfo.FunctionId, True)
                .ReplaceXMLFormTag(sXml, "FuncHasGui", lFuncInfo.HasGui, True)
                .ReplaceXMLFormTag(sXml, "FuncResizable", lFuncInfo.Resizable, True)
                .ReplaceXMLFormTag(sXml, "FuncPrintable", lFuncInfo.Printable, True)
                ' The application id uses the FDT 1.2.1 encoding only when CreateXML found that
                ' version, which is why m_bFdt121Behaviour must be set before building.
                If lFuncInfo.ApplicationId <> CRTFunctionCall.RTFdtApplicationId.faiNone Then
                    .ReplaceXMLFormTag(sXml, "FuncAppId", CRTFunctionCall.EncodeApplicationID(lFuncInfo.ApplicationId, m_bFdt121Behaviour), True)
                Else
                    .ProcessXMLFormTagElementList(sXml, "FuncAppId", Nothing)
                End If

                ' Function properties:
                Dim bFuncToggle As Boolean = True
                ' The initial values are overwritten right below from StatusFlags. For example,
                ' flags 5 give toggle and enabled, but not checked, hidden or separator.
                Dim bFuncChecked As Boolean = False
                Dim bFuncEnabled As Boolean = False
                Dim bFuncHidden As Boolean = True
                Dim bFuncSeparator As Boolean = False
                Dim lStatusFlags As RTFunctionStatusFlags = lFuncInfo.StatusFlags
                bFuncToggle = ((lStatusFlags And RTFunctionStatusFlags.fsfToggle) <> 0)
                bFuncChecked = ((lStatusFlags And RTFunctionStatusFlags.fsfChecked) <> 0)
                bFuncEnabled = ((lStatusFlags And RTFunctionStatusFlags.fsfEnabled) <> 0)
                bFuncHidden = ((lStatusFlags And RTFunctionStatusFlags.fsfHidden) <> 0)
                bFuncSeparator = ((lStatusFlags And RTFunctionStatusFlags.fsfSeparator) <> 0)

                .ReplaceXMLFormTag(sXml, "FuncToggle", bFuncToggle, True)
                .ReplaceXMLFormTag(sXml, "FuncChecked", bFuncChecked, True)
                .ReplaceXMLFormTag(sXml, "FuncEnabled", bFuncEnabled, True)
                .ReplaceXMLFormTag(sXml, "FuncHidden", bFuncHidden, True)
                .ReplaceXMLFormTag(sXml, "FuncSeparator", bFuncSeparator, True)

                ' The function's own hidden flag becomes its contribution to the parent group's
                ' visibility.
                abIsHidden = bFuncHidden

                Return sXml

            ElseIf TypeOf aFuncItem Is CRTDtmFunctionInfo.CDocumentItem Then
                Dim lDocument As CRTDtmFunctionInfo.CDocumentItem = DirectCast(aFuncItem, CRTDtmFunctionInfo.CDocumentItem)
                Dim sXml As String = m_tplDocument
                .ReplaceXMLFormTag(sXml, "DocLabel", lDocument.Label, True)
                .ReplaceXMLFormTag(sXml, "DocHelp", lDocument.Descriptor, True)
                .ReplaceXMLFormTag(sXml, "DocPath", lDocument.FileOrUrl, True)
                .ReplaceXMLFormTag(sXml, "DocMimeType", lDocument.MimeType, True)
                ' Documents are never hidden, so a group holding at least one document is always
                ' visible.
                abIsHidden = False
                Return sXml

            ElseIf TypeOf aFuncItem Is CRTDtmFunctionInfo.CFunctionGroup Then
                ' Recurses with the same location, so a nested group decides its own standard
                ' grouping.
                Return Me.BuildFunctionGroup(aXmlHelpers, DirectCast(aFuncItem, CRTDtmFunctionInfo.CFunctionGroup), aLocation, abIsHidden)
            End If

            Return String.Empty
        End With
    End Function

    ' Filter:

    Private Sub ApplyFunctionFilters( _
            ByVal aFuncGroup As CRTDtmFunctionInfo.CFunctionGroup, _
            ByVal aFdtState As CRTDtmInterface.RTDtmFdtState)
        ' Walks backwards so that removing element i only shifts elements that have already been
        ' handled.
        For i As Integer = aFuncGroup.Items.Length - 1 To 0 Step -1
            Dim lFuncItem As CRTDtmFunctionInfo.CFunctionItem = aFuncGroup.Items(i)
            If TypeOf lFuncItem Is CRTDtmFunctionInfo.CInvokeFunctionItem Then
                With DirectCast(lFuncItem, CRTDtmFunctionInfo.CInvokeFunctionItem)
                    ' Items without a name or with a negative TreeId are neither cached nor
                    ' filtered. Later, BuildFunctionItemXml renders them as empty.
                    If .Name <> "" AndAlso .TreeId >= 0 Then
                        ' Create a new CFunctionInfo structure for this item 
                        ' and add it to the cache:
                        Dim lFuncInfo As New CRTFunctionInfo
                        lFuncInfo.Name = .Name
                        lFuncInfo.FunctionId = .TreeId
                        lFuncInfo.ApplicationId = .ApplicationId

                        If TypeOf lFuncItem Is CRTDtmFunctionInfo.CUIFunctionItem Then
                            Dim lUiFuncItem As CRTDtmFunctionInfo.CUIFunctionItem = DirectCast(lFuncItem, CRTDtmFunctionInfo.CUIFunctionItem)
                            lFuncInfo.HasGui = True
                            lFuncInfo.Printable = lUiFuncItem.Printable
                        Else
                            lFuncInfo.HasGui = False
                            lFuncInfo.Printable = False
                        End If
                        lFuncInfo.Resizable = lFuncInfo.HasGui
                        lFuncInfo.ParentName = aFuncGroup.Name
                        ' Every cached function starts as toggle-only, and enabled and hidden bits
                        ' are added below.
                        lFuncInfo.StatusFlags = RTFunctionStatusFlags.fsfToggle

                        ' Calculate initial status flags:
                        Dim bFuncEnabled As Boolean = False
                        ' Any FDT state at or above Online counts as online.
                        Dim bOnline As Boolean = (aFdtState >= CRTDtmInterface.RTDtmFdtState.Online)
                        Select Case .FunctionState
                            Case CRTDtmFunctionInfo.DtmFunctionState.Offline_only
                                bFuncEnabled = Not bOnline
                            Case CRTDtmFunctionInfo.DtmFunctionState.Online_only
                                bFuncEnabled = bOnline
                            Case CRTDtmFunctionInfo.DtmFunctionState.Online_and_Offline
                                bFuncEnabled = True
                            Case Else
                                ' depending on the opcodes "Online" and "Offline"
                                If bOnline Then
                                    bFuncEnabled = True
                                Else
                                    ' With an unspecified function state in offline mode, the
                                    ' function is enabled unless
                                    ' CRTFunctionCall.IsOnlineApplicationId classes its
                                    ' application id as online.
                                    bFuncEnabled = Not CRTFunctionCall.IsOnlineApplicationId(lFuncInfo.ApplicationId)
                                End If
                        End Select

                        ' Optionally override function state according to runtime settings:
                        If Not bFuncEnabled AndAlso Me.AlwaysEnableDefaultFunction AndAlso Me.DefaultFunctionID <> "" Then
                            ' Applies only to a function that came out disabled while the option
                            ' is on and a default id exists. DefaultFunctionID is already set by
                            ' BuildFunctions before this runs. A default id that fails to parse
                            ' leaves the function disabled.
                            Dim nDefaultFuncId As Integer = -1
                            If Integer.TryParse(Me.DefaultFunctionID, nDefaultFuncId) Then
                                If lFuncInfo.FunctionId = nDefaultFuncId Then
                                    bFuncEnabled = True
                                End If
                            End If
                        End If

                        If bFuncEnabled Then
                            lFuncInfo.StatusFlags = lFuncInfo.StatusFlags Or RTFunctionStatusFlags.fsfEnabled
                        End If
                        ' An invisible item keeps its cache entry but gets fsfHidden, which
                        ' BuildFunctionItemXml turns into FuncHidden.
                        If Not .Visible Then
                            lFuncInfo.StatusFlags = lFuncInfo.StatusFlags Or RTFunctionStatusFlags.fsfHidden
                        End If

                        ' Cache this item together with its function id:
                        Me.m_Functions.Add(lFuncInfo.FunctionId, lFuncInfo)

                        ' Check if this function should be filtered:
                        ' Retrieve modified properties by calling registered filter:
                        Dim lFilter As CRTFunctionFilter = Nothing
                        ' The info object is already in m_Functions, so any flag change made by a
                        ' filter below also updates the cached entry.
                        If Me.m_EnumeratedFunctionFilterDelegate IsNot Nothing Then
                            lFilter = Me.m_EnumeratedFunctionFilterDelegate(m_OpPhase, lFuncInfo)
                        End If

                        If lFilter Is Nothing Then
                            ' The lookup key uses the current phase value as a whole, so it
                            ' matches entries that SetFunctionFilter wrote for that exact phase
                            ' value. If no key matches, the Hashtable returns Nothing.
                            lFilter = DirectCast(Me.m_Filters.Item(BuildFunctionFilterKey(m_OpPhase, lFuncInfo.Name)), CRTFunctionFilter)
                        End If

                        If lFilter IsNot Nothing Then
                            If lFilter.bRemove Then
                                ' Remove entire function:
                                Me.m_Functions.Remove(lFuncInfo.FunctionId)

                                ' Remove function item:
                                Array.Copy(aFuncGroup.Items, i + 1, aFuncGroup.Items, i, aFuncGroup.Items.Length - 1 - i)
                                ' After the shift, dropping the last slot shrinks the array by
                                ' one. For example, with length 4 and i = 1, items 2 and 3 move to
                                ' 1 and 2, and indices 0 to 2 remain. With length 1 the result is
                                ' an empty array.
                                ReDim Preserve aFuncGroup.Items(aFuncGroup.Items.Length - 2)

                            Else
                                ' Replaces the computed flags completely, so a filter must include
                                ' fsfEnabled itself if the function should stay enabled.
                                lFuncInfo.StatusFlags = lFilter.nStatusFlags
                            End If
                        End If
                    End If
                End With
            ElseIf TypeOf lFuncItem Is CRTDtmFunctionInfo.CFunctionGroup Then
                Dim lSubGroup As CRTDtmFunctionInfo.CFunctionGroup = DirectCast(lFuncItem, CRTDtmFunctionInfo.CFunctionGroup)
                ApplyFunctionFilters(lSubGroup, aFdtState)
                ' A sub-group left empty after its own filtering is removed, which also drops
                ' groups that held only removed or empty groups.
                If lSubGroup.Items.Length = 0 Then
                    ' Remove function group item:
                    Array.Copy(aFuncGroup.Items, i + 1, aFuncGroup.Items, i, aFuncGroup.Items.Length - 1 - i)
                    ReDim Preserve aFuncGroup.Items(aFuncGroup.Items.Length - 2)
                End If
            End If
        Next
    End Sub

    ' CRTFunctions:

    Private m_RootFunctions As CRTDtmFunctionInfo.CFunctionGroup = Nothing
    ''' <summary>
    ''' Holds the invariant-culture text of the default tree id, or an empty string when the data
    ''' model gives a negative id.
    ''' </summary>
    Private m_DefaultFunctionId As String = String.Empty
    ''' <summary>
    ''' The phase passed to the last BuildFunctions call. It is used for filter keys and for the
    ''' delegate.
    ''' </summary>
    Private m_OpPhase As CRTOperationPhase.RTDtmOperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopUndefined
    ''' <summary>
    ''' Maps "name::phase" keys to CRTFunctionFilter objects. One SetFunctionFilter call stores the
    ''' same object under every phase bit it covers.
    ''' </summary>
    Private m_Filters As New Hashtable
    ''' <summary>
    ''' Maps a function's tree id to its CRTFunctionInfo. It is cleared and refilled on each
    ''' BuildFunctions call, and read by the builders and GetCachedFunctionInfo.
    ''' </summary>
    Private m_Functions As New Hashtable
    Private m_EnumeratedFunctionFilterDelegate As DEnumeratedFunctionFilter = Nothing

    ' Building of XML:

    Public Function CreateXML(ByVal RTContext As CRTContext) As String
        ' On success it receives the finished form. An ApplicationException, such as the one
        ' thrown when BuildFunctions has not run, is logged and leaves this empty. Other exception
        ' types propagate to the caller.
        Dim sXml As String = String.Empty

        Try
            If m_RootFunctions Is Nothing Then
                Throw New ApplicationException("Functions must be built before this method can be called.")
            End If

            With RTContext.XmlHelpers
                ' Form:
                Dim sDtmFuncsForm As String = .GetInstanceXMLForm("DTMFuncs", True, Nothing)

                ' Stored in a field because the recursive builders read it when they encode
                ' application ids.
                m_bFdt121Behaviour = (RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121))

                ' Forms:
                Dim nTmpPos As Integer = -1 ' | Single pass for all tags!
                ' The five extractions share nTmpPos and run in one fixed order through the form.
                ' They fill the template fields that BuildFunctionGroup and BuildFunctionItemXml
                ' copy for each item.
                m_tplStdFunctions = .ExtractXMLFormTaggedElement(sDtmFuncsForm, "StdFunctionsName", nTmpPos)
                m_tplFunctions = .ExtractXMLFormTaggedElement(sDtmFuncsForm, "FunctionsName", nTmpPos)
                m_tplStdFunction = .ExtractXMLFormTaggedElement(sDtmFuncsForm, "StdFuncName", nTmpPos)
                m_tplFunction = .ExtractXMLFormTaggedElement(sDtmFuncsForm, "FuncName", nTmpPos)
                m_tplDocument = .ExtractXMLFormTaggedElement(sDtmFuncsForm, "DocLabel", nTmpPos)

                ' Before FDT 1.2.1, Resizable and Printable are dropped from both the standard
                ' and the plain function template.
                If Not m_bFdt121Behaviour Then
                    ' Before FDT 1.2.1, the default-function attribute and the resizable and
                    ' printable attributes are dropped from both function templates before any
                    ' item is built.
                    .ProcessXMLFormTagAttribute(sDtmFuncsForm, "DefaultFunctionId", Nothing)

                    .ProcessXMLFormTagAttribute(m_tplStdFunction, "FuncResizable", Nothing)
                    .ProcessXMLFormTagAttribute(m_tplStdFunction, "FuncPrintable", Nothing)
                    .ProcessXMLFormTagAttribute(m_tplFunction, "FuncResizable", Nothing)
                    .ProcessXMLFormTagAttribute(m_tplFunction, "FuncPrintable", Nothing)
                End If

                ' Build.
                Dim oDefFuncId As Object = Nothing
                ' The default id is emitted only when that function is cached and enabled. For
                ' example, tree id 7 with flags 5 yields 7. If a filter removed it or cleared
                ' fsfEnabled, oDefFuncId stays Nothing.
                If Me.m_DefaultFunctionId <> "" Then
                    ' The text came from the invariant-culture ToString in BuildFunctions, so
                    ' parsing it with the same culture round-trips.
                    Dim nDefaultFuncId As Integer = Integer.Parse(Me.m_DefaultFunctionId, System.Globalization.CultureInfo.InvariantCulture)
                    Dim lFuncInfo As CRTFunctionInfo = Me.GetCachedFunctionInfo(nDefaultFuncId)
                    If lFuncInfo IsNot Nothing AndAlso (lFuncInfo.StatusFlags And RTFunctionStatusFlags.fsfEnabled) <> 0 Then
                        oDefFuncId = nDefaultFuncId
                    End If
                End If

                .ProcessXMLFormTagAttribute(sDtmFuncsForm, "DefaultFunctionId", oDefFuncId)

                Dim bIsHidden As Boolean = False ' Not that interesting.
                ' The root group is built at Root location, so it is never wrapped as a standard
                ' group itself. Its hidden result is not used.
                .ReplaceXMLFormTag(sDtmFuncsForm, "Functions", Me.BuildFunctionGroup(RTContext.XmlHelpers, m_RootFunctions, FunctionItemLocation.Root, bIsHidden), False)

                ' Finish.
                .RemoveAllTaggedElements(sDtmFuncsForm)
                sXml = sDtmFuncsForm
            End With

        Catch ex As System.ApplicationException
            sXml = String.Empty
            ' The message combines this class's full type name, a dictionary text and the
            ' exception message, separated by a blank line.
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_create_error") & Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

        Return sXml
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty array when there are no matching documents.
    ''' BuildFunctions relies on that to skip the documents folder.
    ''' </summary>
    Public Shared Function GetActiveFunctionDocuments( _
                ByVal aRTContext As CRTContext) As CRTDtmFunctionInfo.CDocumentItem()

        ' Get a list of snapped DTM docs:
        Dim lDocs As CRTDtmInit.RTDtmDocument() = aRTContext.DtmDeviceInfo.GetMatchingDocuments(aRTContext, True)

        ' Return this list with the most current information:
        If lDocs Is Nothing OrElse lDocs.Length = 0 Then
            Return Nothing
        End If

        Dim lReturn As CRTDtmFunctionInfo.CDocumentItem() = _
                New CRTDtmFunctionInfo.CDocumentItem(lDocs.Length - 1) {}
        For i As Integer = 0 To lDocs.Length - 1
            Dim lRTDocItem As CRTDtmFunctionInfo.CDocumentItem = _
                    New CRTDtmFunctionInfo.CDocumentItem()
            lRTDocItem.Label = lDocs(i).Label
            lRTDocItem.Descriptor = lDocs(i).Help
            lRTDocItem.FileOrUrl = lDocs(i).FileOrUrl
            ' For a URL such as a path ending in ".pdf", the extension is still taken from the
            ' last segment, so URLs with a known extension get a real MIME type.
            Dim sFileExt As String = System.IO.Path.GetExtension(lRTDocItem.FileOrUrl)
            lRTDocItem.MimeType = GetMimeTypeFromFileExtension(sFileExt)
            ' Fallbacks when the extension is unknown: a URL becomes "html"; a file with the
            ' extension ".abc" becomes "application/abc"; a file without an extension becomes
            ' "text"; an exe becomes "application". Any other document type keeps the empty
            ' string.
            If lRTDocItem.MimeType = "" Then
                Select Case lDocs(i).Type
                    Case CRTDtmInit.RTDtmDocument.RTDtmDocumentType.docTypeUrl
                        lRTDocItem.MimeType = "html"
                    Case CRTDtmInit.RTDtmDocument.RTDtmDocumentType.docTypeFile
                        ' GetExtension includes the dot, so a length above 1 means at least one
                        ' character follows it.
                        If sFileExt.Length > 1 Then
                            lRTDocItem.MimeType = "application/" & sFileExt.Substring(1).ToLower
                        Else
                            lRTDocItem.MimeType = "text"
                        End If
                    Case CRTDtmInit.RTDtmDocument.RTDtmDocumentType.docTypeExe
                        lRTDocItem.MimeType = "application"
                End Select
            End If

            lReturn(i) = lRTDocItem
        Next

        Return lReturn
    End Function

    Public Sub BuildFunctions( _
                ByVal RTContext As CRTContext, _
                ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase)

        Dim lDtmFuncInfo As CRTDtmFunctionInfo = RTContext.DataModel.GetDtmFunctions()
        ' Stored before filtering because ApplyFunctionFilters reads m_OpPhase for filter keys and
        ' the delegate.
        m_OpPhase = aOpPhase

        ' Initialize root function group:
        m_RootFunctions = New CRTDtmFunctionInfo.CFunctionGroup()
        m_RootFunctions.Label = "Functions"
        m_RootFunctions.Descriptor = String.Empty
        m_RootFunctions.Name = String.Empty

        ' Add the functions after applying filters
        m_RootFunctions.Items = lDtmFuncInfo.Items

        ' The documents folder is added only when the data model supplies a label for it, and only
        ' if GetActiveFunctionDocuments returns documents.
        If lDtmFuncInfo.DocumentsLabel <> "" Then

            ' Create the virtual documents folder and it's child elements

            Dim lDocFunctions As New CRTDtmFunctionInfo.CFunctionGroup()
            lDocFunctions.Label = lDtmFuncInfo.DocumentsLabel
            lDocFunctions.Descriptor = String.Empty
            lDocFunctions.Name = "DtmDocuments"
            lDocFunctions.Items = GetActiveFunctionDocuments(RTContext)

            ' Merge virtual documents folder with items of root functions (if exists):
            If Not lDocFunctions.Items Is Nothing Then
                Dim bLabelFound As Boolean = False
                ' The first top-level group whose label equals the documents label receives the
                ' documents, appended after its existing items. Only top-level groups are
                ' searched.
                For nFunItems As Integer = 0 To m_RootFunctions.Items.Length - 1
                    Dim lFuncGroup As CRTDtmFunctionInfo.CFunctionGroup = TryCast(m_RootFunctions.Items(nFunItems), CRTDtmFunctionInfo.CFunctionGroup)
                    If Not lFuncGroup Is Nothing AndAlso lFuncGroup.Label = lDocFunctions.Label Then
                        Dim lItemsLen As Integer = lFuncGroup.Items.Length
                        ReDim Preserve lFuncGroup.Items(lItemsLen - 1 + lDocFunctions.Items.Length)
                        Array.Copy(lDocFunctions.Items, 0, lFuncGroup.Items, lItemsLen, lDocFunctions.Items.Length)
                        bLabelFound = True
                        Exit For
                    End If
                Next

                ' No folder with same label found -> add the virtual folder with the document items under the root folder:
                If Not bLabelFound Then
                    ' With no matching label, the virtual "DtmDocuments" group is added as the
                    ' last root item.
                    ReDim Preserve m_RootFunctions.Items(m_RootFunctions.Items.Length)
                    m_RootFunctions.Items(m_RootFunctions.Items.Length - 1) = lDocFunctions
                End If
            End If
        End If

        ' Must be set before ApplyFunctionFilters, whose AlwaysEnableDefaultFunction check reads
        ' DefaultFunctionID.
        If lDtmFuncInfo.DefaultFunctionTreeId >= 0 Then
            Me.m_DefaultFunctionId = lDtmFuncInfo.DefaultFunctionTreeId.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Else
            Me.m_DefaultFunctionId = String.Empty
        End If

        ' Clear the list of functions and create new ones based on modifications carried out by filters:
        m_Functions.Clear()
        ' Runs after the documents merge. Document items are neither invocable nor groups, so the
        ' filters leave them in place, and a non-empty documents folder survives the removal of
        ' empty groups.
        ApplyFunctionFilters(m_RootFunctions, RTContext.DtmInterface.FdtState)
    End Sub

    ''' <summary>
    ''' Example: function "Foo" in phase 4 gives the key "Foo::4".
    ''' </summary>
    Protected Function BuildFunctionFilterKey(ByVal nOpPhase As Integer, ByVal aFunctionName As String) As String
        Return (aFunctionName & "::" & nOpPhase)
    End Function

    ''' <summary>
    ''' Walks the powers of two up to the phase-set value and removes the key for each bit that is
    ''' set. For example, set 5 removes the phase-1 and phase-4 entries. Errors from Remove are
    ''' swallowed.
    ''' </summary>
    Public Sub RemoveFunctionFilter(ByVal aFunctionName As String, _
            Optional ByVal aOpPhaseSet As CRTOperationPhase.RTDtmOperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopFilterAll)
        Dim nOpPhase As Integer = 1
        Dim nOpPhaseSet As Integer = aOpPhaseSet
        While nOpPhase <= nOpPhaseSet
            If (nOpPhase And nOpPhaseSet) <> 0 Then
                Try
                    m_Filters.Remove(BuildFunctionFilterKey(nOpPhase, aFunctionName))
                Catch
                End Try
            End If
            nOpPhase *= 2
        End While
    End Sub

    ''' <summary>
    ''' A single filter object is shared by every phase bit in the set, and assigning through Item
    ''' replaces any earlier filter for the same name and phase. The filter takes effect at the next
    ''' BuildFunctions call.
    ''' </summary>
    Public Sub SetFunctionFilter(ByVal aFunctionName As String, _
            ByVal aStatusFlags As RTFunctionStatusFlags, _
            ByVal aRemove As Boolean, _
            Optional ByVal aOpPhaseSet As CRTOperationPhase.RTDtmOperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopFilterAll)

        Dim lFuncFilter As New CRTFunctionFilter()
        lFuncFilter.nStatusFlags = aStatusFlags
        lFuncFilter.bRemove = aRemove
        Dim nOpPhase As Integer = 1
        Dim nOpPhaseSet As Integer = aOpPhaseSet
        While nOpPhase <= nOpPhaseSet
            If (nOpPhase And nOpPhaseSet) <> 0 Then
                m_Filters.Item(BuildFunctionFilterKey(nOpPhase, aFunctionName)) = lFuncFilter
            End If
            nOpPhase *= 2
        End While
    End Sub

    ''' <summary>
    ''' An unknown id finds no Hashtable entry, so the result is Nothing. BuildFunctionItemXml and
    ''' CreateXML both check for that.
    ''' </summary>
    Public Function GetCachedFunctionInfo(ByVal aFunctionId As Integer) As CRTFunctionInfo
        Return DirectCast(m_Functions.Item(aFunctionId), CRTFunctionInfo)
    End Function

    ''' <summary>
    ''' The ids come in Hashtable order, not tree order. An empty cache gives a zero-length array.
    ''' </summary>
    Public Function GetCachedFunctionIds() As Integer()
        ' Returns all ids of available functions after the last BuildFunctions() call.

        Dim nReturn(m_Functions.Count - 1) As Integer
        m_Functions.Keys.CopyTo(nReturn, 0)
        Return nReturn
    End Function

    ''' <summary>
    ''' Read during BuildFunctions. Setting it afterwards changes nothing until BuildFunctions runs
    ''' again.
    ''' </summary>
    Public Property EnumeratedFunctionFilter() As DEnumeratedFunctionFilter
        Get
            Return m_EnumeratedFunctionFilterDelegate
        End Get
        Set(ByVal value As DEnumeratedFunctionFilter)
            m_EnumeratedFunctionFilterDelegate = value
        End Set
    End Property

    ''' <summary>
    ''' Empty when the data model gave no default. Otherwise it holds the default tree id as text,
    ''' whether or not that function survived filtering.
    ''' </summary>
    Public ReadOnly Property DefaultFunctionID() As String
        Get
            Return m_DefaultFunctionId
        End Get
    End Property

    ' AlwaysEnableDefaultFunction:

    Private m_bAlwaysEnableDefaultFunction As Boolean = False
    ''' <summary>
    ''' Read only during BuildFunctions, where it can force the default function to be enabled
    ''' regardless of the online or offline state.
    ''' </summary>
    Public Property AlwaysEnableDefaultFunction() As Boolean
        Get
            Return m_bAlwaysEnableDefaultFunction
        End Get
        Set(ByVal value As Boolean)
            m_bAlwaysEnableDefaultFunction = value
        End Set
    End Property

    Public ReadOnly Property ActiveOperationPhase() As CRTOperationPhase.RTDtmOperationPhase
        Get
            ' Returns the active operational phase of the last BuildFunctions() call.
            Return m_OpPhase
        End Get
    End Property

    ' Special treatment of "HasGui", "Resizable" and "Printable" for fdt1.2.1 and 1.2.2.
    Dim m_bFdt121Behaviour As Boolean = False

    ' Temporary forms:
    Dim m_tplStdFunctions As String = String.Empty
    ''' <summary>
    ''' Filled by CreateXML from the form, and copied for each group or item by the builders, so
    ''' they hold only the state from the most recent CreateXML call.
    ''' </summary>
    Dim m_tplFunctions As String = String.Empty
    Dim m_tplStdFunction As String = String.Empty
    Dim m_tplFunction As String = String.Empty
    Dim m_tplDocument As String = String.Empty

End Class
