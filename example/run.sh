#!/bin/bash
# Starts the SQL Server stand-in on 127.0.0.1,1433 with the schemas and the example data, writes
# /c/WinLic/LicSvr.key for it, then one program from /c/Soluciones (as root, after a build):
#   bash example/run.sh backup                               Tp_RbdBak.exe 1, with an SMTP server on :2525
#   bash example/run.sh lorvorix [seguridad [FROM TO] | usuarios]   LorvoRix.exe 1 Administrador ...
set -e
raiz=$(cd "$(dirname "$0")/.." && pwd)
datos=/tmp/sqlserver-ejemplo
export MONO_IOMAP=all
[ -n "$DISPLAY" ] || pantalla="xvfb-run -a"
trap 'kill $(jobs -p) 2>/dev/null' EXIT
rm -rf $datos && mkdir -p $datos /c/SierraDocs /c/BDrive/ZBack /c/Soluciones
sed "s/ANO/$(date +%Y)/g" $raiz/example/BDBak.sql > $datos.sql
dotnet $raiz/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 $datos secreto \
  BDBak=$raiz/Tp_RbdBak/BDBak.sql BDBak=$datos.sql BDSeg=$raiz/LorvoRix/BDSeg.sql BDSeg=$raiz/example/BDSeg.sql \
  BDAct_EJ=$raiz/example/BDEjemplo.sql BDCnt_EJ_$(date +%Y)=$raiz/example/BDEjemplo.sql key=/c/WinLic/LicSvr.key > $datos.log 2>&1 &
sleep 3
cd /c/Soluciones
if [ "$1" = backup ]; then
  python3 -m zipfile -c /c/BDrive/ZBack/BK$(date -d yesterday +%m%d%Y).zip $raiz/example/BDEjemplo.sql
  python3 -u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:2525 > /tmp/smtp-ejemplo.log &
  $pantalla mono $raiz/Tp_RbdBak/bin/Debug/net48/Tp_RbdBak.exe 1
  sleep 1
  echo "== /c/SierraDocs/Bitacora_Rbd.log"; cat /c/SierraDocs/Bitacora_Rbd.log 2>/dev/null || true
  echo "== zips"; find /c/SierraBDRbd /PC -name '*.zip' 2>/dev/null
  echo "== mail (/tmp/smtp-ejemplo.log)"; grep -E "^b'(To|Cc|Subject):|filename=" /tmp/smtp-ejemplo.log
else
  shift
  $pantalla mono $raiz/LorvoRix/bin/Debug/net48/LorvoRix.exe 1 Administrador "$@"
fi
