#!/usr/bin/env bash
# Installs the Debian packages that building, testing and running need, then registers the
# stand-in AutoCAD console. Run as root.
set -e
apt-get update
DEBIAN_FRONTEND=noninteractive apt-get install -y mono-runtime mono-devel libmono-system-windows-forms4.0-cil xvfb xauth
bash "$(dirname "$0")/stubs/register-console.sh"
