' Holds one layout to be exported with its title block, drawing configuration and target path, and
' derives the DWF file-name suffix from the block's LAYOUTNAME attribute.
Option Strict Off
Option Explicit On

Imports Teigha.DatabaseServices

Namespace RKV
Public Class TORTERIOLayout

    Public Property Layoutname As String
    Public objID As ObjectId
    Public blkID As ObjectId
    Private pLayoutSuffix As String
    Private pDWFName As String
    Public hid As String
    Public Drawingconfig As TORTERIODrawingKonfig
    Public DWFFullPath As String = ""

    Public Sub New(ByVal ta As Transaction, _
                   ByVal tLayoutname As String, _
                   ByVal tobjid As ObjectId, _
                   ByVal tblkid As ObjectId, _
                   ByVal thid As String, _
                   ByVal tDrawingConfig As TORTERIODrawingKonfig)
        Layoutname = tLayoutname
        objID = tobjid
        blkID = tblkid
        hid = thid
        ' Reads the LAYOUTNAME and DWFNAME attribute values of the block reference through the
        ' caller's open transaction, which must still be active.
        Dim blkRef As BlockReference = ta.GetObject(tblkid, OpenMode.ForRead)
        pLayoutSuffix = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blkRef.AttributeCollection, "LAYOUTNAME")
        pDWFName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, blkRef.AttributeCollection, "DWFNAME")
        ' The value "----" means that no suffix is wanted and is stored as empty.
        If pLayoutSuffix = "----" Then pLayoutSuffix = ""
        Drawingconfig = tDrawingConfig
    End Sub

    ''' <summary>
    ''' Example: with layout "EG", the attribute "~layoutname~" gives "-EG", the attribute "OG1"
    ''' gives "-OG1", and an empty value gives "".
    ''' </summary>
    Public ReadOnly Property DWFNameSuffix As String
        Get
            If pLayoutSuffix = String.Empty Then
                Return ""
            ElseIf pLayoutSuffix.ToUpper() = "~LAYOUTNAME~" Then
                Return "-" & Layoutname
            Else
                Return "-" & pLayoutSuffix
            End If
        End Get
    End Property

    Public ReadOnly Property DWFName As String
        Get
            Return pDWFName
        End Get
    End Property

End Class
End Namespace
