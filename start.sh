#!/usr/bin/env bash
# Starts the softphone with the stand-ins of stubs/ (the licence server's running), under xvfb-run where
# there is no display. The call list database is made from src/tbl_Verwaltung_Anruferliste.sql in
# ~/FoodDeliveryPro unless it is there, and that folder is stored where the ordering program stores it
# (GetSetting "Food-Delivery Pro.NETSettings", "DB", "Root"); it is also the working folder, which holds
# FD_NET_VOIP_Settings_3.txt.
set -e
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/stubs/setup.sh"
folder=$HOME/FoodDeliveryPro
mkdir -p "$folder"
[ -f "$folder/DBFoodDeliveryPro.mdb" ] || sqlite3 "$folder/DBFoodDeliveryPro.mdb" < "$here/src/tbl_Verwaltung_Anruferliste.sql"
key="$HOME/.mono/registry/CurrentUser/software/vb and vba program settings/food-delivery pro.netsettings/db"
mkdir -p "$key"
printf '<values>\n<value name="Root"\ntype="string">%s</value>\n</values>\n' "$folder" > "$key/values.xml"
cd "$folder"
run=(mono "$here/src/bin/Debug/net48/VBNetSoftphone.exe")
if [ -n "$DISPLAY" ]; then exec "${run[@]}"; else exec xvfb-run -a "${run[@]}"; fi
