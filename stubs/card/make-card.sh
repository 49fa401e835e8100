#!/usr/bin/env bash
# Makes the stand-in card's input in folder $1: certificate.der (with the subject fields and the
# two 1.3.6.1.4.1.49952 extensions, API URL and TIN, that SmartCardManager.GetInfo reads) and
# taxcore.key (the TaxCore public key, DER).
set -e
mkdir -p "$1" && cd "$1"
hex() { printf %s "$1" | od -An -tx1 | tr -d ' \n'; }
openssl req -x509 -newkey rsa:2048 -nodes -keyout card.pem -days 3650 -outform DER -out certificate.der \
  -subj "/CN=WLRV7Q2X/serialNumber=WLRV7Q2X/O=Test Trgovina/OU=Main Shop/street=Glavna 1/L=Novi Grad/ST=Centar" \
  -addext "1.3.6.1.4.1.49952.5.6.2=DER:$(hex https://api.taxcore.test/)" \
  -addext "1.3.6.1.4.1.49952.5.6.3=DER:$(hex 100200300)" 2>/dev/null
openssl genrsa 2048 2>/dev/null | openssl rsa -pubout -outform DER -out taxcore.key 2>/dev/null
rm card.pem
