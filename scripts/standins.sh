#!/bin/bash
# Starts the stand-ins for devices, outside programs and servers (sourced after prepare.sh, which
# sets ROOT, RUN, HOME_RUN and builds stubs/devices/<Name>/ into EXE/devices/<Name>/).
# - copies the stand-in program (stubs/devices/Outside) under each name and folder the code starts
#   it from: C:\ECR\ and C:\ECR2\ (card terminal bridges, stored-value terminal), C:\CTK\CTK.EXE,
#   C:\GoBK\ (and C:\LorveRo\, where fmAP301 looks) notify.exe and ddpost.exe, App.Path (EXE/)
#   APSendHQ.exe BKInvoice.exe BKPrintInv.exe InvPost.exe, and the invoice folder (InvE_Dir) with the
#   subfolders the code writes into (ADD, Void, Unvoid, DISC);
#   `taskkill` and `xdg-open` (the desktop's viewer of OpenTxtFile) go on PATH ($RUN/bin), where
#   VB Shell looks for them;
# - starts once, in the background, with their pid in $RUN/<name>.pid: the AP7 cloud on
#   127.0.0.1:3456 and :3600, the card terminal of the serial line COM3 on 127.0.0.1:9301 (bmBase
#   reaches COMn through AP7_COM<n>), and the receipt printer PrinterStub on 127.0.0.1:9100 (jobs
#   in $RUN/printer).
OUTSIDE="$ROOT/EXE/devices/Outside/Outside.exe"

for d in ECR ECR2 CTK GoBK LorveRo APClient; do mkdir -p "$RUN/C:/$d"; done
# bmSVC reads C:\ecr\ecr_out.dat: the lower-case folder is the same folder
[ -e "$RUN/C:/ecr" ] || ln -s ECR "$RUN/C:/ecr"
for d in ECR ECR2; do
  for n in ecr.exe ECRTool.exe ecr200.exe vti.exe SystexEcr.EXE ECR32.exe; do cp -f "$OUTSIDE" "$RUN/C:/$d/$n"; done
done
cp -f "$OUTSIDE" "$RUN/C:/CTK/CTK.EXE"
for n in notify.exe ddpost.exe; do cp -f "$OUTSIDE" "$RUN/C:/GoBK/$n"; done
cp -f "$OUTSIDE" "$RUN/C:/LorveRo/notify.exe"
for n in APSendHQ.exe BKInvoice.exe BKPrintInv.exe InvPost.exe; do cp -f "$OUTSIDE" "$ROOT/EXE/$n"; done
inve=$(sed -n 's/.*name="InvE_Dir"[^>]*>\(.*\)<\/value>.*/\1/p' \
  "$HOME_RUN/.mono/registry/CurrentUser/software/vb and vba program settings/bk3/ip/values.xml" 2>/dev/null || true)
if [ -n "$inve" ]; then
  inve="${inve//\\//}"
  case "$inve" in /*) ;; *) inve="$RUN/$inve" ;; esac
  mkdir -p "$inve"/{ADD,Void,Unvoid,DISC} && cp -f "$OUTSIDE" "$inve/InvPost.exe"
fi
mkdir -p "$RUN/bin"
for n in taskkill xdg-open; do
  printf '#!/bin/sh\nexec mono "%s" --as %s "$@"\n' "$OUTSIDE" "$n" > "$RUN/bin/$n"
  chmod +x "$RUN/bin/$n"
done
case ":$PATH:" in *":$RUN/bin:"*) ;; *) export PATH="$RUN/bin:$PATH" ;; esac

# bgstart NAME COMMAND...: runs COMMAND in $RUN in the background unless $RUN/NAME.pid is alive
alive() { [ -f "$RUN/$1.pid" ] && kill -0 "$(cat "$RUN/$1.pid")" 2>/dev/null; }
bgstart() {
  local name=$1
  shift
  if ! alive "$name"; then
    pkill -f -- "--as $name|$name.exe" || true   # one left by another checkout holds the port
    (cd "$RUN" && HOME="$HOME_RUN" exec "$@" >"$RUN/$name.out" 2>&1 3>&- 4>&- 5>&- 6>&- 7>&- 8>&- 9>&-) &
    echo $! >"$RUN/$name.pid"
  fi
}

bgstart AP7Cloud mono "$OUTSIDE" --as AP7Cloud 3456 3600

bgstart EDCTerm mono "$OUTSIDE" --as EDCTerm 9301
export AP7_COM3="127.0.0.1:9301"

if [ -f "$ROOT/EXE/devices/PrinterStub/PrinterStub.exe" ]; then
  bgstart PrinterStub mono "$ROOT/EXE/devices/PrinterStub/PrinterStub.exe" 9100 "$RUN/printer"
fi
