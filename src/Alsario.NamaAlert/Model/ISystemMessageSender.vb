' Marks a type that reports system messages through an event.
Imports System

Namespace Model
	Public Interface ISystemMessageSender
		Event SendSystemMessage As EventHandler(Of SystemMessageEventArgs)
	End Interface
End Namespace
