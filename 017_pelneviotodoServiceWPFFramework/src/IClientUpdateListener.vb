' Contract for objects that react to a pushed ClientUpdateMessage.
Imports pelnevio.todoService.Common

Public Interface IClientUpdateListener

    Sub OnClientUpdates(updatemessage As ClientUpdateMessage)

End Interface
