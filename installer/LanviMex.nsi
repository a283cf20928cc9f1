; Installer of Minerex LanviMex, built by Admin > Publish update (PublishUpdateDialog.Publish):
;   makensis -DVERSION=1.0.1 -DSOURCE=<folder of the built program> -DOUTFILE=<installer.exe> LanviMex.nsi
Unicode true
Name "Minerex LanviMex ${VERSION}"
OutFile "${OUTFILE}"
InstallDir "$PROGRAMFILES\Minerex LanviMex"
RequestExecutionLevel admin

Page directory
Page instfiles

Section
  SetOutPath "$INSTDIR"
  File /r "${SOURCE}/*.*"
  CreateDirectory "$SMPROGRAMS\Minerex LanviMex"
  CreateShortcut "$SMPROGRAMS\Minerex LanviMex\Minerex LanviMex.lnk" "$INSTDIR\LanviMex.exe"
SectionEnd
