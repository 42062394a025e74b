#!/usr/bin/env bash
# Installs the Debian packages that build, run and test both programs need.
set -e
pkgs="mono-devel mono-4.0-service mariadb-server dovecot-imapd dovecot-pop3d python3-aiosmtpd slapd ldap-utils xvfb locales"
if ! dpkg -s $pkgs >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $pkgs
fi
if ! locale -a 2>/dev/null | grep -qi '^de_DE.utf8$'; then
  sed -i 's/^# *de_DE.UTF-8 UTF-8/de_DE.UTF-8 UTF-8/' /etc/locale.gen
  locale-gen >/dev/null
fi
