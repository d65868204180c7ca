#!/bin/sh
# Stand-in for ClipGenerate's installer, only its one step the licence check needs: registers the
# product in Mono's registry (HKEY_CURRENT_USER, kept in ~/.mono/registry) under
# SOFTWARE\MilaTia\Products\MilaTia.ClipGenerate with InstallFolder, DataFolder and RegisterUrl,
# each folder ending in a backslash. It writes no key file and no .lic: the program starts in demo mode.
# Usage: sh stubs/register-clipgenerate.sh [program folder] [data folder] [registration address]
top=$(cd "$(dirname "$0")/.." && pwd)
export INSTALL_FOLDER="${1:-$top/003_MilaTiaClipGenerate/src/bin/Debug/net48}"
export DATA_FOLDER="${2:-$HOME/MilaTia/ClipGenerate}"
export REGISTER_URL="${3:-http://www.audiotools.example/software/register}"
mkdir -p "$DATA_FOLDER"
csharp -e 'var k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"SOFTWARE\MilaTia\Products\MilaTia.ClipGenerate");
k.SetValue("InstallFolder", Environment.GetEnvironmentVariable("INSTALL_FOLDER") + "\\");
k.SetValue("DataFolder", Environment.GetEnvironmentVariable("DATA_FOLDER") + "\\");
k.SetValue("RegisterUrl", Environment.GetEnvironmentVariable("REGISTER_URL")); k.Close();'
