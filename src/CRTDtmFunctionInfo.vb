''' <summary>
''' The DTM's function tree, filled by its data model (IRTDataModel.GetDtmFunctions).
''' </summary>
Public Class CRTDtmFunctionInfo

    ''' <summary>
    ''' Undefined is 0, so an invoke item that sets no FunctionState is Undefined.
    ''' </summary>
    Public Enum DtmFunctionState As Integer
        Undefined = 0
        Offline_only
        Online_only
        Online_and_Offline
    End Enum

    Public Class CFunctionItem
        Public Name As String
        Public Label As String
        Public Descriptor As String
    End Class

    ''' <summary>
    ''' A group holds any CFunctionItem, groups included, so the tree can nest to any depth.
    ''' </summary>
    Public Class CFunctionGroup
        Inherits CFunctionItem
        Public Items As CFunctionItem()
    End Class

    Public Class CInvokeFunctionItem
        Inherits CFunctionItem
        Public TreeId As Integer
        Public ApplicationId As CRTFunctionCall.RTFdtApplicationId
        Public FunctionState As DtmFunctionState
        ''' <summary>
        ''' An item is visible unless it sets this to False.
        ''' </summary>
        Public Visible As Boolean = True
    End Class

    ''' <summary>
    ''' A UI item also carries TreeId, ApplicationId, FunctionState and Visible from
    ''' CInvokeFunctionItem.
    ''' </summary>
    Public Class CUIFunctionItem
        Inherits CInvokeFunctionItem
        Public Printable As Boolean
    End Class

    Public Class CDocumentItem
        Inherits CFunctionItem
        Public FileOrUrl As String
        Public MimeType As String
    End Class

    ''' <summary>
    ''' This is the top level of the tree; groups carry the deeper levels in their own Items.
    ''' </summary>
    Public Items As CFunctionItem()
    Public DocumentsLabel As String
    ''' <summary>
    ''' The tree id of the default function; -1 for none.
    ''' </summary>
    Public DefaultFunctionTreeId As Integer = -1

End Class
