#!/usr/bin/env bash
# Prepara in DIR un'installazione di prova del programma di studio per ImpostaUtenza:
# DIR/reg (registro di Mono, da usare con MONO_REGISTRY_PATH=DIR/reg) con la chiave
# HKLM\SOFTWARE\Melredex\Profim2000, DIR/Profim2000 (cartella del programma, InfoConnector.xml)
# e DIR/Archivi con PROFB000.MDB e FIMP0001.MDB (file SQLite per lo stand-in ADODB).
set -euo pipefail
DIR=$(realpath -m "$1"); DATA=$(dirname "$(realpath "$0")")
rm -rf "$DIR/reg" "$DIR/Profim2000" "$DIR/Archivi"
mkdir -p "$DIR/reg/LocalMachine/software/melredex/profim2000" "$DIR/Profim2000" "$DIR/Archivi"
cat > "$DIR/reg/LocalMachine/software/melredex/profim2000/values.xml" <<XML
<values>
<value name="Path Applicativo" type="string">$DIR/Profim2000</value>
<value name="Path Archivi Base" type="string">$DIR/Archivi</value>
<value name="Path Archivi Personalizzazione" type="string">$DIR/Archivi</value>
<value name="Path registry" type="string">$DIR/Archivi</value>
</values>
XML
for db in PROFB000 FIMP0001; do
  python3 -c 'import sqlite3,sys; sqlite3.connect(sys.argv[1]).executescript(open(sys.argv[2]).read())' "$DIR/Archivi/$db.MDB" "$DATA/$db.sql"
done
