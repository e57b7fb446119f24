Option Explicit Off

Namespace FSOScript
		''<remarks>
		'' Value: Attributes
		'' Comment: The attributes of a file
		'' Values:<list type="table">
		''			<item> <term>Alias</term>      <description>	The file is an alias.</description></item>
		''			<item> <term>Archive</term>    <description>	The file is an archiv.</description></item>
		''			<item> <term>Compressed</term> <description>	The file is compressed.</description></item>
		''			<item> <term>Directory</term>  <description>	The file is a directory.</description></item>
		''			<item> <term>Hidden</term>     <description>	The file is hidden.</description></item>
		''			<item> <term>Normal</term>     <description>	The file is a normal file with no attributes.</description></item>
		''			<item> <term>ReadOnly</term>   <description>	The file is a read-only file. Attribute is read/write.</description></item>
		''			<item> <term>System</term>     <description>	The file is part of the operating system or is used exclusively by the operating system.</description></item>
		''			<item> <term>Volume</term>     <description>	The file is the disk drive volume label. This attribute cannot be used with any other file attribute.</description></item>
		''		</list>
		''</remarks>
		Public Enum FileAttribute
			''' <summary>
			''' Each attribute except Normal is a single bit, so values combine with Or and are
			''' tested with And. For example, Hidden Or ReadOnly is 3.
			''' </summary>
			[Alias] = 1024	'' The file is an alias.
			Archive = 32	'' The file is an archiv.
			Compressed = 2048	'' The file is compressed.
			Directory = 16	'' The file is a directory.
			Hidden = 2	'' The file is hidden.
			''' <summary>
			''' Normal is zero, so testing it with And always fails. Compare for equality instead.
			''' </summary>
			Normal = 0	'' The file is a normal file with no attributes.
			[ReadOnly] = 1	'' The file is a read-only file. Attribute is read/write.
			[System] = 4	'' The file is part of the operating system or is used exclusively by the operating system.

			''' <summary>
			''' Volume is meant to stand alone. Combining it with other bits gives a value no single
			''' member describes.
			''' </summary>
			Volume = 8	'' The file is the disk drive volume label. This attribute cannot be used with any other file attribute.

		End Enum


		''<remarks>
		'' Value: IOMode
		'' Comment: Input/output mode
		'' Values:<list type="table">
		''			<item> <term>ForAppending</term>	<description>	Associated file is open for append. Data can be written to the end of the file.</description></item>
		''			<item> <term>ForReading</term>		<description>	Associated file for read-only. Data can't be written to this file.</description></item>
		''			<item> <term>ForWriting</term>		<description>	Associated file for write.</description></item>
		''		</list>
		''</remarks>
		Public Enum [IOMode]
			''' <summary>
			''' ForAppending is 8, not 3, so the modes are not a dense range. Don't derive them
			''' arithmetically.
			''' </summary>
			ForAppending = 8	'' Associated file is open for append. Data can be written to the end of the file.

			ForReading = 1	'' Associated file for read-only. Data can't be written to this file.

			ForWriting = 2	'' Associated file for write.

		End Enum


		''<remarks>
		'' Value: SpecialFolder
		'' Comment: Special folder
		'' Values:<list type="table">
		''			<item> <term>Desktop</term>           <description>	Desktop folder.</description></item>
		''			<item> <term>ProgramFiles</term>      <description>	Program folder for 32-bit applications (for example "&lt;driveletter&gt;:\Programs\")</description></item>
		''			<item> <term>SystemFolder</term>      <description>	System folder</description></item>
		''			<item> <term>TemporaryFolder</term>   <description>	Temporary file folder</description></item>
		''			<item> <term>WindowsFolder</term>     <description>	Windows folder</description></item>
		''		</list>
		''</remarks>
		Public Enum SpecialFolderConst
			SystemFolder = 1	'' System folder

			TemporaryFolder = 2	'' Temporary file folder

			''' <summary>
			''' WindowsFolder is 0, so an unset value of this enum reads as WindowsFolder.
			''' </summary>
			WindowsFolder = 0	'' Windows folder

			''' <summary>
			''' Desktop is 16 and ProgramFiles is 38 in decimal, outside the 0 to 2 range of the
			''' other members.
			''' </summary>
			Desktop = &H10	'' Desktop folder.

			ProgramFiles = &H26	'' Program folder for 32-bit applications (for example "<driveletter>:\Programs\")

		End Enum

End Namespace
