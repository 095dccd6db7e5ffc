#!/bin/sh
# Makes a controller workspace in folder $1 and makes it the one the controller opens:
#   $1/ALVERO/ScenarioInfo.mdb   from ScenarioInfo.sql (an SQLite file, the Access stand-in), and
#   GeoMODSIM.mdb, ObservedData.mdb, ScenarioAnalysis.mdb beside it from their .sql files (empty tables)
#   $1/MODSIM, $1/MODFLOW/BaseFiles   (a new scenario's MODFLOW folder is copied from BaseFiles)
#   registry value Workspace under HKEY_CURRENT_USER\WalkerPreferences (Mono: ~/.mono/registry)
# Usage: sh make_workspace.sh ~/walker
set -e
[ -n "$1" ] || { echo "usage: $0 workspace-folder" >&2; exit 1; }
mkdir -p "$1/ALVERO" "$1/MODSIM" "$1/MODFLOW/BaseFiles"
ws=$(cd "$1" && pwd)
[ ! -e "$ws/ALVERO/ScenarioInfo.mdb" ] || { echo "$ws/ALVERO/ScenarioInfo.mdb exists" >&2; exit 1; }
sql=$(cd "$(dirname "$0")" && pwd)
csharp -r:/usr/lib/mono/4.5/Mono.Data.Sqlite.dll -e "
foreach (var db in new[] { \"ScenarioInfo\", \"GeoMODSIM\", \"ObservedData\", \"ScenarioAnalysis\" }) {
var c = new Mono.Data.Sqlite.SqliteConnection(\"Data Source=$ws/ALVERO/\" + db + \".mdb\"); c.Open();
var cmd = c.CreateCommand(); cmd.CommandText = System.IO.File.ReadAllText(\"$sql/\" + db + \".sql\"); cmd.ExecuteNonQuery(); c.Close(); }
Microsoft.Win32.Registry.CurrentUser.CreateSubKey(\"WalkerPreferences\").SetValue(\"Workspace\", \"$ws\");"
echo "workspace $ws"
