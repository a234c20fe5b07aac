#!/bin/sh
# Builds the program and starts it here with the stand-ins of stubs/: onco.ini points the database at the
# SQLite stand-in (SqlServerStandIn.vb) and the listener at 127.0.0.1:11112. The environment folder (log
# files, error log, database) is ./env, or the folder that ONCODICOM_ENV names.
set -e
cd "$(dirname "$0")/.."
ENV_DIR="${ONCODICOM_ENV:-$PWD/env}"
BIN=src/bin/Debug/net48
dotnet build src -v q -nologo
dotnet build stubs -v q -nologo -o "$BIN"
mkdir -p "$ENV_DIR"
sed "s#ENVIRONMENT#$ENV_DIR#g" stubs/onco.ini > "$BIN/onco.ini"
# The stand-in's registration goes into the program's config.
grep -q DbProviderFactories "$BIN/ONCODICOM.exe.config" || sed -i "s#</configuration>#$(grep '<system.data>' stubs/app.config)</configuration>#" "$BIN/ONCODICOM.exe.config"
cd "$BIN"
MONO_IOMAP=all exec mono ONCODICOM.exe
