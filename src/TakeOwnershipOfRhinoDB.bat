@echo off
rem Takes ownership of the database files in C:\RhinoDB so that AutoUpdate can back them up.
takeown /f C:\RhinoDB /r /d y
icacls C:\RhinoDB /grant Administrators:F /t
