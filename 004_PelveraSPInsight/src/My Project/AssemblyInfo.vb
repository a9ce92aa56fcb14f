' Lets the VB tests reach the task runner's Friend start-up code.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SPInsight.VbTests")>
