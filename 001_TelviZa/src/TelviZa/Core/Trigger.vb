Namespace TelviZa.Core
  ''' <summary>
  ''' When a trigger fires, in the order of the dialogs' combo entries 1 to 4.
  ''' </summary>
  Friend Enum TriggerCondition
    ''' <summary>The new value is at or above the trigger value.</summary>
    SameOrHigherAlways
    ''' <summary>The value rises to or past the trigger value.</summary>
    SameOrHigherRising
    ''' <summary>The new value is below the trigger value.</summary>
    LowerAlways
    ''' <summary>The value falls below the trigger value.</summary>
    LowerFalling
  End Enum

  ''' <summary>
  ''' A threshold in base units and the condition under which two consecutive readings reach it.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend Class Trigger
    Friend UnitValue As Double
    Friend Condition As TriggerCondition

    ''' <summary>
    ''' True when the step from the previous reading Last to the current reading New meets the
    ''' condition.
    ''' </summary>
    Friend Function Check(ByVal Last As Double, ByVal [New] As Double) As Boolean
      Select Case Condition
        Case TriggerCondition.SameOrHigherAlways
          Return [New] >= UnitValue
        Case TriggerCondition.SameOrHigherRising
          Return Last < UnitValue AndAlso UnitValue <= [New]
        Case TriggerCondition.LowerAlways
          Return [New] < UnitValue
        Case TriggerCondition.LowerFalling
          Return Last >= UnitValue AndAlso UnitValue > [New]
      End Select
      Return False
    End Function
  End Class

End Namespace
