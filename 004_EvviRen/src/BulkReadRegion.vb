''' <summary>
''' Bulk Read Region Data Structure
''' </summary>
''' <remarks>
''' Foundation data structure for bulk read region allocation.
''' Each polling group contains multiple regions that represent contiguous device memory blocks.
''' </remarks>
Public Class BulkReadRegion

    ' ========================================
    ' PROPERTIES
    ' ========================================

    ''' <summary>
    ''' Tag prefix identifying the device (e.g., "ProductionPLC.")
    ''' </summary>
    Public Property TagPrefix As String = ""

    ''' <summary>
    ''' Tag suffix identifying the region (e.g., "DintArray1", "UDT_Main_Status")
    ''' </summary>
    Public Property TagSuffix As String = ""

    ''' <summary>
    ''' Full tag suffix portion (e.g., "DintArray1[0]" or "UDT_Array[5].MemberName")
    ''' </summary>
    Public Property FullTagSuffix As String = ""

    ''' <summary>
    ''' Starting array index for this region (0-based)
    ''' </summary>
    Public Property StartIndex As Integer = 0

    ''' <summary>
    ''' Size of this region in bytes
    ''' </summary>
    Public Property SizeInBytes As Integer = 0

    ''' <summary>
    ''' Number of elements in this region
    ''' </summary>
    Public Property ElementCount As Integer = 0

    ''' <summary>
    ''' Full FLAT.tagname for CIP read operations 
    ''' </summary>
    Public Property FlatTagName As String = ""

    ''' <summary>
    ''' Priority level of this region
    ''' </summary>
    Public Property Priority As Integer = 1

    ''' <summary>
    ''' Bulk read type of this region
    ''' </summary>
    Public Property Type As BulkReadType

    ''' <summary>
    ''' WriteOptimization tells system if W/Confirm calls can be optimized
    ''' </summary>
    Public Property WriteOptimization As Boolean = False

    ''' <summary>
    ''' Write optimization contains the Flat.Tagname and Tag/Member address
    ''' </summary>
    Public Property WriteOptimizationDetails As String = ""

End Class
