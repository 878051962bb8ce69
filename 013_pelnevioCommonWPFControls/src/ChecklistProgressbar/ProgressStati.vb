' Four progress states in order: waiting, working, succeeded and failed.
Namespace ChecklistProgressbar

	Public Enum ProgressStati
		Waiting
		Working
		Succeeded
		Failed
	End Enum

End Namespace
