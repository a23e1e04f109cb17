#!/bin/sh
# Makes the self-signed certificate of the upload-site stand-in (CN=localhost,
# subjectAltName DNS:localhost, IP:127.0.0.1) into a folder that git ignores.
# Usage: sh make-cert.sh [FOLDER]   (default: cert/ beside this script)
# Writes FOLDER/cert.pem and FOLDER/key.pem; keeps them when both exist.
set -e
dir=${1:-$(dirname "$0")/cert}
mkdir -p "$dir"
echo '*' > "$dir/.gitignore"
if [ -s "$dir/cert.pem" ] && [ -s "$dir/key.pem" ]; then
	echo "$dir/cert.pem"
	exit 0
fi
openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -sha256 \
	-keyout "$dir/key.pem" -out "$dir/cert.pem" -subj "/CN=localhost" \
	-addext "subjectAltName=DNS:localhost,IP:127.0.0.1" \
	-addext "basicConstraints=critical,CA:TRUE" \
	-addext "keyUsage=critical,digitalSignature,keyEncipherment,keyCertSign" \
	-addext "extendedKeyUsage=serverAuth" 2>/dev/null
echo "$dir/cert.pem"
