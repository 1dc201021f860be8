#!/usr/bin/env bash
# Starts TalleRio as a new user would: PostgreSQL, the services/licence server stand-in on 127.0.0.1:18080 (and its
# https side on 18443 for DURC and the version files, the tax agency portal stand-in on 18444 and the BancoPosta portal stand-in on 18445),
# then the program under Mono (under Xvfb when there is no display).
set -euo pipefail
cd "$(dirname "$0")"
service postgresql start >/dev/null
dotnet build TalleRio.sln -v q -nologo >/dev/null
exe=TalleRio/src/bin/Debug/net48/TalleRio.exe
# The password the program's ini beside it holds; the program may change both at its first start.
if grep -q 'DB_Password="postgres"' "$(dirname "$exe")/MSInfoXMLIni.xml"; then
  su postgres -c "psql -qc \"ALTER USER postgres PASSWORD 'postgres'\"" >/dev/null
fi
mkdir -p /tmp/tallerio-servizi
# DURC and the update check are reached over https (URL_Durc, URL_Aggiornamenti localhost:18443): Mono trusts the
# stand-in's certificate.
cert-sync --user stubs/ServiziServer/bin/Debug/net48/durc.crt >/dev/null
mono stubs/ServiziServer/bin/Debug/net48/ServiziServer.exe 18080 --porta-tls 18443 --portale-ade 18444 --portale-bancoposta 18445 --dati /tmp/tallerio-servizi &
trap 'kill $!' EXIT
export MONO_IOMAP=all LANG=it_IT.UTF-8
if [ -n "${DISPLAY:-}" ]; then mono "$exe" "$@"; else xvfb-run -a mono "$exe" "$@"; fi
