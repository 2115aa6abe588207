' Bit flags combined with Or; each member is a distinct power of two, None meaning none set.
Namespace Aras.Server.Core
	<Flags()> _
	Friend Enum VersioningModifiers As Integer
		None = 0
		KeepVersionItem = 1
		KeepVersionRelationships = 2
		VersionItemOnPropertyFloat = 4
		VersionRelationshipsOnPropertyFloat = 8
	End Enum
End Namespace
