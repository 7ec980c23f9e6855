''' <summary>
''' Holds a document header with its line items in DocDetailList, which starts as an empty list for
''' each instance. Each insert, update, approve and cancel date has a matching string field. The
''' class does not sync the two, so whoever fills the object sets both. IsExistInDB defaults to
''' False and is only a flag for callers, since nothing in the class reads it. IDs, status, VAT type
''' and percent are stored as given, with no range checks.
''' </summary>
Friend Class DataFromMPOS_Document
    Public DocumentID As Integer
    Public ShopID As Integer
    Public VendorID As Integer
    Public VendorGroupID As Integer
    Public VendorShopID As Integer
    Public DocumentTypeID As Integer
    Public DocumentStatus As Integer
    Public DocumentDate As DateTime
    Public DocumentDateString As String
    Public DocumentYear As Integer
    Public DocumentMonth As Integer
    Public DocumentNumber As Integer
    Public ProductLevelID As Integer
    Public ToInvID As Integer
    Public FromInvID As Integer
    Public InvoiceRef As String
    Public DocumentIDRef As Integer
    Public DocIDRefShopID As Integer
    Public DocumentNote As String
    Public InsertBy As Integer
    Public UpdateBy As Integer
    Public ApproveBy As Integer
    Public VoidBy As Integer
    Public ReceiveBy As Integer
    Public DocumentVATType As Integer
    Public DocumentVATPercent As Decimal
    Public InsertDate As DateTime
    Public UpdateDate As DateTime
    Public ApproveDate As DateTime
    Public CancelDate As DateTime
    '----- New -----
    Public InsertDateString As String
    Public UpdateDateString As String
    Public ApproveDateString As String
    Public CancelDateString As String
    Public UDDID As String
    Public IsExistInDB As Boolean = False
    '------------------------------------
    Public DocDetailList As List(Of DataFromMPOS_DocDetail) = New List(Of DataFromMPOS_DocDetail)
End Class
