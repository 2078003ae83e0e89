#!/bin/bash
# ./start.sh [AP220|AP209|AP301]: prepares the database and the stand-ins the program needs, then
# runs the program (under Xvfb only when there is no display).
set -e
cd "$(dirname "$0")"
PROG="${1:-AP220}"
. scripts/prepare.sh
su postgres -c "psql -lqt" | cut -d'|' -f1 | grep -qw ap220 || bash db/load.sh ap220
. scripts/standins.sh
cd run
if [ -n "$DISPLAY" ]; then X=""; else X="xvfb-run -a"; fi
HOME="$HOME_RUN" exec $X mono ../EXE/AP220.exe "$PROG"
