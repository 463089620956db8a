#!/bin/bash
# Starts the SQL Server stand-in on 127.0.0.1:${PORT:-14330}, points the program's connection settings
# at it (company FIRMA_A, configuration database KONFIGURACJA) and starts the program. Build first
# (README). The stand-in's databases are in $CDN_DANE (else ~/.local/share/CDN_StandIn).
set -e
cd "$(dirname "$0")/.."
export LANG=pl_PL.UTF-8 MONO_IOMAP=all PORT=${PORT:-14330}
mono stubs/SqlSerwer/bin/Debug/net48/SqlSerwer.exe "$PORT" &
trap 'kill $!' EXIT
csharp -e 'foreach (var p in new[] { "Serwer=127.0.0.1,'"$PORT"'", "Baza=FIRMA_A", "Integrated Security <Tak/Nie>=Nie", "Użytkownik=sa", "Hasło=sa",
  "Baza konfiguracyjna=KONFIGURACJA", "Operator=ADMIN" }) Microsoft.Win32.Registry.SetValue(@"HKEY_CURRENT_USER\Software\JK_Bibliotekax_4\JKImportWplatBM", p.Split((char)61)[0], p.Split((char)61)[1]);'
mono src/bin/Debug/net48/JKImportWplatBM.exe
