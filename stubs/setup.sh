#!/bin/bash
# Installs, as root, the Debian packages that build, run and test the tool on this machine.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-devel libmono-system-windows-forms4.0-cil xvfb xauth xdotool unixodbc libsqliteodbc >/dev/null
