Namespace License

''' <summary>
''' The unit of Status.Evaluation_Time.
''' </summary>
Friend Enum EvaluationType
    Days
    Minutes
End Enum

''' <summary>
''' What the last check found, and the program's evaluation settings: the evaluation lock on for
''' 30 days, every other lock off until a licence turns it on.
''' </summary>
Friend Class Status
    Friend Shared Licensed As Boolean = False
    Friend Shared HardwareID As String = ""
    Friend Shared License_HardwareID As String = ""
    Friend Shared KeyValueList As New SortedList()
    Friend Shared Evaluation_Lock_Enabled As Boolean = True
    Friend Shared Evaluation_Time As Integer = 30
    Friend Shared Evaluation_Type As EvaluationType = EvaluationType.Days
    Friend Shared Evaluation_Time_Current As Integer = 0
    Friend Shared Hardware_Lock_Enabled As Boolean = False
    Friend Shared Expiration_Date_Lock_Enable As Boolean = False
    Friend Shared Expiration_Date As DateTime = DateTime.MaxValue
    Friend Shared Number_Of_Uses_Lock_Enable As Boolean = False
    Friend Shared Number_Of_Uses As Integer = 0
    Friend Shared Number_Of_Uses_Current As Integer = 0
    Friend Shared Number_Of_Instances_Lock_Enable As Boolean = False
    Friend Shared Number_Of_Instances As Integer = 0
    Friend Shared License As Byte()
    Friend Shared Expired As Boolean = False
End Class

End Namespace
