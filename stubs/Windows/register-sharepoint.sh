#!/bin/sh
# Stands in for a SharePoint 2013 install's registry entry: writes the key that SharePoint sets,
# HKLM\SOFTWARE\Microsoft\Shared Tools\Web Server Extensions\15.0, value Version, into Mono's
# file registry (through Mono's own Microsoft.Win32.Registry, run by the csharp shell of
# mono-complete). Common.GetSharePointVersion (PelveraPELMEDOR) reads it.
# Usage: sh stubs/Windows/register-sharepoint.sh [version]   (default 15.0.4569.1000)
set -e
version="${1:-15.0.4569.1000}"
csharp -e "var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\\Microsoft\\Shared Tools\\Web Server Extensions\\15.0\"); key.SetValue(\"Version\", \"$version\"); key.Close(); print(\"SharePoint version key: $version\");"
