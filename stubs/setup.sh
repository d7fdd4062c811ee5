#!/usr/bin/env bash
# Sets up this machine for lightbox (run as root): installs the Debian packages the project needs,
# builds the stand-ins in stubs/ into stubs/build, and starts the services that the tests and
# examples use. A second run changes nothing.
set -eu
cd "$(dirname "$0")"
out=$PWD/build
mkdir -p "$out"

packages="mono-complete libmono-oracle4.0-cil xvfb xauth unixodbc odbc-mariadb mariadb-server p7zip-full libsqlite3-dev gcc"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages >/dev/null
fi

# build: each target is remade only when its source is newer
build_c() { # output, source, gcc flags
  if [ ! -f "$1" ] || [ "$2" -nt "$1" ]; then gcc -shared -fPIC -O2 -o "$1" "$2" ${3:-}; fi
}

# MariaDB for DbOdbc: database and user lightbox, password lightbox
if ! mysqladmin ping >/dev/null 2>&1; then service mariadb start >/dev/null; fi
mysql -e "CREATE DATABASE IF NOT EXISTS lightbox; CREATE USER IF NOT EXISTS 'lightbox'@'localhost' IDENTIFIED BY 'lightbox'; GRANT ALL ON lightbox.* TO 'lightbox'@'localhost';"

# Kernel32 stand-in (stubs/kernel32), preloaded with LD_PRELOAD
build_c "$out/libkernel32.so" kernel32/kernel32.c "-ldl"

# 7-zip32 stand-in (stubs/7-zip32), loaded by name from LD_LIBRARY_PATH
build_c "$out/7-zip32.dll" 7-zip32/7-zip32.c

# Oracle client stand-in (stubs/oci), Mono's "oci" library from LD_LIBRARY_PATH
build_c "$out/libclntsh.so" oci/oci.c "-lsqlite3"

# SQL Server stand-in (stubs/tds): 127.0.0.1 port 14330, databases in stubs/build/tds-data
if [ ! -f "$out/tds/tds.exe" ] || [ -n "$(find tds -maxdepth 1 -newer "$out/tds/tds.exe" \( -name '*.vb' -o -name '*.vbproj' \))" ]; then
  dotnet build tds -o "$out/tds" -nologo -v q >/dev/null
  if [ -f "$out/tds.pid" ]; then kill "$(cat "$out/tds.pid")" 2>/dev/null || true; sleep 1; fi
fi
mkdir -p "$out/tds-data"
[ -f "$out/tds-data/lightbox.db" ] || : > "$out/tds-data/lightbox.db"
tds_up() { (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; }
if ! tds_up; then
  setsid nohup mono "$out/tds/tds.exe" 14330 "$out/tds-data" >>"$out/tds.log" 2>&1 </dev/null &
  echo $! > "$out/tds.pid"
  for _ in $(seq 50); do tds_up && break; sleep 0.2; done
fi
