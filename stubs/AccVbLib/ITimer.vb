' Stand-in for the maker's shared library (AccVbLib): the interface through which TimerMgr reaches its subscribers.
' cAccVbClass, AccVbForm and AccVbUserControl implement it and raise their evTimer from it.
Public Interface ITimer
    Sub RaiseTimerEvent(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double)
End Interface
