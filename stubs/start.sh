#!/usr/bin/env bash
# The start command (README): builds, starts PostgreSQL with the demo company and the SQL Server
# stand-in (stubs/services.sh), points the program's settings at this machine when it has none yet,
# and runs JK_Import_Wyciagow under Mono with Polish settings (under Xvfb when there is no display).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build JKImportWyciagow.slnx -nologo -v q
bash stubs/services.sh start

# Mono keeps HKCU\Software\JK\JK_Import_Wyciagow in this file.
klucz="$HOME/.mono/registry/CurrentUser/software/jk/jk_import_wyciagow"
mkdir -p "$klucz"
[ -f "$klucz/values.xml" ] || echo '<values>
</values>' > "$klucz/values.xml"
ustaw() {
  grep -q "name=\"$1\"" "$klucz/values.xml" ||
    sed -i "s#</values>#<value name=\"$1\"\ntype=\"string\">$2</value>\n</values>#" "$klucz/values.xml"
}
ustaw Serwer 127.0.0.1
ustaw Baza CDN_Demo
ustaw Uzytkownik sa
ustaw Haslo demo
ustaw Zintegrowane_Zabezpieczenia Nie
ustaw Limit_Czasu_Polecenia 30
ustaw Operator ADMIN
ustaw Haslo_Operatora ""

export LANG=pl_PL.UTF-8 LC_ALL=pl_PL.UTF-8 MONO_IOMAP=all
# Mono's file dialog opens at the desktop folder and stops on a warning when it is missing.
mkdir -p "$HOME/Desktop"
export ERP_STANDIN_CONNECTION="${ERP_STANDIN_CONNECTION:-Data Source=127.0.0.1;User ID=sa;Password=demo}"
program=src/bin/Debug/net48/JK_Import_Wyciagow.exe
if [ -n "${DISPLAY:-}" ]; then exec mono "$program"; else exec xvfb-run -a -s "-screen 0 1600x1200x24" mono "$program"; fi
