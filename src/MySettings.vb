' Declares an empty, sealed MySettings class inside the add-in namespace.
Friend NotInheritable Class MySettings


End Class
