#!/bin/bash
# Shared preparation of test.sh and start.sh (sourced): installs what is missing, starts
# PostgreSQL and the FTP server on 127.0.0.1, builds, and lays out the working folder run/.
set -e
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
RUN="$ROOT/run"

need=""
command -v mono >/dev/null || need="$need mono-complete"
command -v xvfb-run >/dev/null || need="$need xvfb xauth"
command -v pg_ctlcluster >/dev/null || need="$need postgresql"
[ -d /usr/share/fonts/truetype/wqy ] || need="$need fonts-wqy-microhei"
# Arial's metrics (Liberation Sans): the report and slip columns are measured in that font
[ -d /usr/share/fonts/truetype/liberation ] || need="$need fonts-liberation"
command -v vsftpd >/dev/null || [ -x /usr/sbin/vsftpd ] || need="$need vsftpd"
if [ -n "$need" ]; then
  apt-get update -q >/dev/null
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need >/dev/null
fi

# PostgreSQL 15 on 127.0.0.1:5432, role ap220
if ! pg_lsclusters -h 2>/dev/null | grep -q online; then
  pg_ctlcluster 15 main start
fi
su postgres -c "psql -qtc \"SELECT 1 FROM pg_roles WHERE rolname='ap220'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE ap220 LOGIN SUPERUSER PASSWORD 'ap220'\""

# Build the stand-ins, the program and the tests
dotnet build "$ROOT/stubs/Stubs.vbproj" -nologo -v q -clp:ErrorsOnly
for p in "$ROOT"/stubs/devices/*/*.vbproj; do
  [ -f "$p" ] && dotnet build "$p" -nologo -v q -clp:ErrorsOnly -o "$ROOT/EXE/devices/$(basename "$(dirname "$p")")"
done
dotnet build "$ROOT/src/AP220.vbproj" -nologo -v q -clp:ErrorsOnly

# The working folder: drive-letter paths of the code (C:\ECR\...) live under run/C:/ (see README)
mkdir -p "$RUN/home" "$RUN/print" "$ROOT/LOG"
# Printer names that count as installed (frmVSPBlank.IsPrinterInstalled): the slip printers of
# DAT/registry.sh. A name reaches the receipt printer stand-in by the rule of bmBase.IO.vb.
for p in ORDER1 KITCHEN1 BILL1; do
  grep -qx "$p" "$RUN/print/printers.lst" 2>/dev/null || echo "$p" >> "$RUN/print/printers.lst"
done
for d in ECR CTK GoBK APClient BK35_SD ECR400; do mkdir -p "$RUN/C:/$d"; done

# Registry keys the code reads with GetSetting (Mono keeps them under $HOME/.mono/registry)
reg() {
  local d="$RUN/home/.mono/registry/CurrentUser/software/vb and vba program settings/${1,,}/${2,,}"
  mkdir -p "$d"
  [ -f "$d/values.xml" ] || echo "<values>" > "$d/values.xml"
  perl -0pi -e "s{<value name=\"$3\"\\s[^>]*>[^<]*</value>\\s*}{}; s{</values>\\s*}{}" "$d/values.xml"
  printf '<value name="%s" type="string">%s</value>\n</values>\n' "$3" "$4" >> "$d/values.xml"
}
reg SYS AP7 WorkDir "$RUN/C:/APClient"
[ -f "$ROOT/DAT/registry.sh" ] && . "$ROOT/DAT/registry.sh"

export HOME_RUN="$RUN/home"
export MONO_IOMAP=all
export AP7_PRINT_DIR="$RUN/print"

# The FTP server of the day-end upload (settings BKSENDBHQ\FTP\* point at it). Its folder lies
# outside the checkout, which may sit where ap7ftp cannot enter; run/ftp leads to it.
FTP_DIR=/srv/ap7ftp
mkdir -p /var/run/vsftpd/empty "$FTP_DIR/upload" "$FTP_DIR/download"
[ -L "$RUN/ftp" ] || { rm -rf "$RUN/ftp"; ln -s "$FTP_DIR" "$RUN/ftp"; }
id ap7ftp >/dev/null 2>&1 || useradd -d "$FTP_DIR" -s /bin/bash ap7ftp
echo "ap7ftp:ap7ftp" | chpasswd
usermod -d "$FTP_DIR" ap7ftp
chown -R ap7ftp "$FTP_DIR"
pgrep -f "vsftpd .*/scripts/vsftpd.conf" >/dev/null || /usr/sbin/vsftpd "$ROOT/scripts/vsftpd.conf"
