#!/usr/bin/env bash
# Install step: builds the solution, then protects the installed software version with DPAPI
# (LocalMachine scope, the program's entropy) on this machine and writes it into the setting
# "versione" of every built UniEMensIndivAuto.exe.config, where EnvironmentManager reads it.
set -euo pipefail
cd "$(dirname "$0")"
VERSION=1.0.0
dotnet build UniEMensIndivAuto.sln
protected=$(csharp -r:System.Security -e "Console.WriteLine(Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.Default.GetBytes(\"$VERSION\"), new byte[9], System.Security.Cryptography.DataProtectionScope.LocalMachine)));")
find . -path '*/bin/*' -name UniEMensIndivAuto.exe.config -print0 |
  xargs -0 -r sed -i "s#<add key=\"versione\" value=\"[^\"]*\"#<add key=\"versione\" value=\"$protected\"#"
