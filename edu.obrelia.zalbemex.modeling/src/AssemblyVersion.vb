' The version the program writes into the input files it saves (InputFileManager, through
' ModelingVersion). CaseFactory.convertfile upgrades every file marked older than 5.6.0, so the
' files of this build carry that version.
<Assembly: System.Reflection.AssemblyVersion("5.6.0.0")>
