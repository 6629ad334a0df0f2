''' <summary>
''' These three GUIDs fix the class's COM identity. Changing any of them makes it a different COM
''' type that registered clients will not find.
''' </summary>
<ComClass(ComClass1.ClassId, ComClass1.InterfaceId, ComClass1.EventsId)> _
Public Class ComClass1

   ' The ComClass1 class id that is exposed to COM
   Public Const ClassId As String = "3ffce97b-64da-46a2-b349-9b15795acdd2"

   ' The interface id that is exposed to COM
   Public Const InterfaceId As String = "fc2e09ce-c4ef-4055-9292-fe9004016395"

   ' The events id that is exposed to COM
   Public Const EventsId As String = "29d7bf54-7e4f-4eed-9eb2-bd6e0b70ede8"

   ' A creatable COM class must have a Public
   ' Sub New() with no parameters, otherwise, the
   ' class will not be registered in the COM registry
   ' and cannot be created via CreateObject.
   Public Sub New()
      MyBase.New()
   End Sub


   Public Function DoItToIt() As Integer
      DoItToIt = 187
   End Function


End Class
