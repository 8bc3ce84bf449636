@echo off
rem Makes Explorer read the folders' icons again.
ie4uinit.exe -show
