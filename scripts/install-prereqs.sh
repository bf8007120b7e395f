#!/usr/bin/env bash
# Installs what the build, the tests and the starts need (Debian 12, as root). The .NET SDK is on the machine.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-complete postgresql nginx-light mono-fastcgi-server4 xvfb xauth gcc unixodbc odbc-postgresql >/dev/null
