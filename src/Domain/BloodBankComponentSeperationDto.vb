Namespace Cylaza.Mediware.CAS.Domain

    ' One separation of a whole-blood bag into components, as the Save handler fills it.
    Public Class BloodBankComponentSeperationHEADERDto
        Public Property ProcessCode As String
        ''' <summary>
        ''' Stored as the header's bcsh_processdate.
        ''' </summary>
        Public Property ProcessDate As Date
        Public Property ProcessBy As String
        Public Property UserCode As String
        ''' <summary>
        ''' Each item becomes one detail row under the header, inserted in list order.
        ''' </summary>
        Public Property ComponentList As List(Of BloodBankComponentSeperationDETAILDto)
    End Class

    ' One component bag of a separation.
    Public Class BloodBankComponentSeperationDETAILDto
        Public Property HeaderCode As String
        ''' <summary>
        ''' Stored as bcsd_sort_order, which sets the row's SLno when the separation is loaded back.
        ''' </summary>
        Public Property SortOrder As Integer
        Public Property Component As String
        Public Property Type As String
        ''' <summary>
        ''' Stored as bcsd_bag_no and read back as UnformattedBagNo.
        ''' </summary>
        Public Property BagNo As String
        ''' <summary>
        ''' Stored as bcsd_final_bag_no; this is the number shown as BagNo and checked for
        ''' duplicates against other stocks.
        ''' </summary>
        Public Property FinalBagNo As String
        Public Property BloodVolume As Double
        Public Property BloodPer As Double
        Public Property ExpiryDate As Date
        Public Property ExpiryPeriodDays As Integer
        Public Property Remarks As String
        Public Property Rack As String
        Public Property SegmentNo As String
        Public Property BloodGroup As String
        Public Property BleededDate As Date
    End Class

End Namespace
