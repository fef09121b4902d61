#!/usr/bin/env bash
# Da lanciare sotto xvfb-run: avvia ImpostaUtenza.exe sull'installazione preparata in DIR
# (prepara.sh), fotografa la finestra, spunta l'utenza alla riga N (1 = prima) con un clic
# (xdotool) e preme Ok. Altri argomenti (es. /disattivazione) passano al programma.
set -euo pipefail
DIR=$(realpath "$1"); RIGA=$2; shift 2
EXE=$(dirname "$(realpath "$0")")/../src/bin/Debug/net48/ImpostaUtenza.exe
MONO_REGISTRY_PATH="$DIR/reg" mono "$EXE" "$@" &
P=$!
W=$(xdotool search --sync --name "Configurazione utenze" | head -1)
sleep 2
import -window "$W" "$DIR/utentiStudio.png"
[ "$RIGA" -gt 0 ] && xdotool mousemove --window "$W" 24 $((168 + 14 * RIGA)) click 1 && sleep 1
xdotool mousemove --window "$W" 512 357 click 1
wait $P
