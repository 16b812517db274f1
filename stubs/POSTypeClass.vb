' Stand-in for the maker's POSTypeClass library, which can't be had: the staff record, the
' pay-type property check and the order enums that this library uses.
Namespace POSTypeClass

    ''' <summary>One staff member as POSUtilSQL.GetStaffDetailInfo fills it.</summary>
    Public Class Data_StaffDetail
        Public iStaffID As Integer
        Public iStaffRoleID As Integer
        Public szStaffCode As String = ""
        Public szStaffFirstName As String = ""
        Public szStaffLastName As String = ""
        Public szStaffFullName As String = ""
    End Class

    Public Class PayTypeFormat_Data
        ''' <summary>PayTypeProperty holds the property ids set on a pay type, comma separated.</summary>
        Public Shared Function IsSetThisPropertyInPaymentProperty(ByVal payTypeProperty As String, ByVal propertyID As Integer) As Boolean
            For Each part As String In payTypeProperty.Split(","c)
                Dim id As Integer
                If Integer.TryParse(part.Trim(), id) AndAlso id = propertyID Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>OrderStatusID of an order line; it also picks the listing order (3 lists in reverse).</summary>
    Public Enum ProductOrderStatus
        NormalStatus = 1
        ReturnStatus = 3
    End Enum

    Public Enum ProductSetType
        DefaultType = 0
        ExtentOrderOfBuffet = 4
        CommentForReturnProduct = 15
    End Enum

    Public Enum SubRoomConstants
        DefaultSubRoomForSale = 0
        SaleInRoomBufet = 1
    End Enum
End Namespace
